''' <summary>
''' Exercises FolderContentsDataSource against a real temporary folder, reaching it only through its
''' IDataSource view, as a bound control would. xUnit builds a new instance for each test, and each
''' instance creates its own folder and removes it recursively in Dispose. Helpers build a source
''' whose Directory parameter names a folder and turn the Select and Update callbacks into return
''' values. The error tests subscribe to the Selected, Updated or Deleted event and set
''' ExceptionHandled, so they cover both the rethrown case and the swallowed case.
''' </summary>
Public Class FolderContentsDataSourceTests
    Implements IDisposable

    ''' <summary>
    ''' The GUID in "N" format is 32 hex digits without hyphens, so each test instance gets its own
    ''' folder name.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "norreto-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive because tests leave files and subfolders behind, for example
        ' renamed ones.
        Directory.Delete(_dir, True)
    End Sub

    Private Function NewSource(ByVal dir As String) As FolderContentsDataSource
        Dim ds As New FolderContentsDataSource()
        ' A plain Parameter with a fixed default value resolves without any page or request.
        ds.SelectParameters.Add(New Parameter("Directory", TypeCode.String, dir))
        Return ds
    End Function

    Private Function Rows(ByVal ds As FolderContentsDataSource, ByVal arguments As DataSourceSelectArguments) As DataView
        Dim result As DataView = Nothing
        ' The result stays Nothing unless the callback passes data, and the handled-error test
        ' depends on getting Nothing back.
        CType(ds, IDataSource).GetView("").Select(arguments, Sub(data) result = CType(data, DataView))
        Return result
    End Function

    <Fact>
    Public Sub Select_ListsFilesAndFolders()
        File.WriteAllText(Path.Combine(_dir, "a.txt"), "abc")
        Directory.CreateDirectory(Path.Combine(_dir, "sub"))
        Dim rowsByName = Rows(NewSource(_dir), DataSourceSelectArguments.Empty).Cast(Of DataRowView)().ToDictionary(Function(r) CStr(r("Name")))
        Assert.Equal(2, rowsByName.Count)
        Assert.Equal(3L, rowsByName("a.txt")("Size"))
        Assert.False(CBool(rowsByName("a.txt")("IsFolder")))
        Assert.Equal(0L, rowsByName("sub")("Size"))
        Assert.True(CBool(rowsByName("sub")("IsFolder")))
    End Sub

    <Fact>
    Public Sub Select_SortsBySortExpression()
        For Each name As String In {"b", "c", "a"}
            File.WriteAllText(Path.Combine(_dir, name), "")
        Next
        ' The descending sort expression turns the files b, c and a into the order c, b, a.
        Dim names = Rows(NewSource(_dir), New DataSourceSelectArguments("Name DESC")).Cast(Of DataRowView)().Select(Function(r) CStr(r("Name")))
        Assert.Equal({"c", "b", "a"}, names)
    End Sub

    <Fact>
    Public Sub Select_ErrorReachesSelectedHandler()
        Dim ds = NewSource(Path.Combine(_dir, "missing"))
        Dim seen As Exception = Nothing
        Dim handled As Boolean = False
        AddHandler ds.Selected, Sub(sender, e)
                                    seen = e.Exception
                                    ' The handled flag is read when the event fires, so setting it
                                    ' later changes the next call without subscribing again.
                                    e.ExceptionHandled = handled
                                End Sub
        ' Because the Selected handler left the error unhandled, the missing-folder error escapes
        ' from Select.
        Assert.Throws(Of DirectoryNotFoundException)(Function() Rows(ds, DataSourceSelectArguments.Empty))
        Assert.IsType(Of DirectoryNotFoundException)(seen)
        handled = True
        Assert.Null(Rows(ds, DataSourceSelectArguments.Empty))
    End Sub

    Private Function Update(ByVal ds As FolderContentsDataSource, ByVal oldName As String, ByVal newName As String) As Integer
        Dim affected As Integer = -1
        ' Keys are empty and only Name is passed, as the new and old value, and the callback
        ' returns False so it does not claim the exception. The affected count stays -1 if the
        ' callback never runs.
        CType(ds, IDataSource).GetView("").Update(New Hashtable(), New Hashtable() From {{"Name", newName}}, New Hashtable() From {{"Name", oldName}},
            Function(count, ex)
                affected = count
                Return False
            End Function)
        Return affected
    End Function

    <Fact>
    Public Sub Update_RenamesFileAndFolder()
        File.WriteAllText(Path.Combine(_dir, "a.txt"), "abc")
        Directory.CreateDirectory(Path.Combine(_dir, "sub"))
        Dim ds = NewSource(_dir)
        Assert.Equal(1, Update(ds, "a.txt", "b.txt"))
        Assert.Equal(1, Update(ds, "sub", "folder"))
        Assert.Equal("abc", File.ReadAllText(Path.Combine(_dir, "b.txt")))
        Assert.True(Directory.Exists(Path.Combine(_dir, "folder")))
        Assert.False(File.Exists(Path.Combine(_dir, "a.txt")) OrElse Directory.Exists(Path.Combine(_dir, "sub")))
    End Sub

    <Fact>
    Public Sub Update_RefusesEmptyOrOutsideNames()
        File.WriteAllText(Path.Combine(_dir, "a.txt"), "abc")
        Dim ds = NewSource(_dir)
        Dim updated As Exception = Nothing
        Dim handled As Boolean = False
        AddHandler ds.Updated, Sub(sender, e)
                                   updated = e.Exception
                                   e.ExceptionHandled = handled
                               End Sub
        Dim thrown = Assert.Throws(Of InvalidOperationException)(Function() Update(ds, "a.txt", ""))
        Assert.Equal("New name is invalid", thrown.Message)
        Assert.Same(thrown, updated)
        ' The name "../x" would point outside the folder. With handled still False, the error
        ' reaches the caller.
        Assert.Throws(Of ArgumentException)(Function() Update(ds, "a.txt", "../x"))
        handled = True
        ' Once the Updated handler marks the error handled, the callback reports 0 rows and the
        ' file keeps its name.
        Assert.Equal(0, Update(ds, "a.txt", ""))
        Assert.True(File.Exists(Path.Combine(_dir, "a.txt")))
    End Sub

    <Fact>
    Public Sub Delete_RemovesFileAndEmptyFolder()
        File.WriteAllText(Path.Combine(_dir, "a.txt"), "abc")
        Directory.CreateDirectory(Path.Combine(_dir, "sub"))
        Directory.CreateDirectory(Path.Combine(_dir, "full", "x"))
        Dim ds = NewSource(_dir)
        Dim deleted As Integer = 0
        AddHandler ds.Deleted, Sub(sender, e)
                                   ' Only deletes without an exception are counted. Marking every
                                   ' error handled lets the loop go on after the non-empty "full"
                                   ' folder fails.
                                   If e.Exception Is Nothing Then deleted += 1
                                   e.ExceptionHandled = True
                               End Sub
        For Each name As String In {"a.txt", "sub", "full"}
            CType(ds, IDataSource).GetView("").Delete(New Hashtable(), New Hashtable() From {{"Name", name}}, Function(count, ex) False)
        Next
        Assert.Equal(2, deleted)
        ' Of the three names, two are deleted and only the folder that still holds a subfolder
        ' remains.
        Assert.Equal({Path.Combine(_dir, "full")}, Directory.GetFileSystemEntries(_dir))
    End Sub

    <Fact>
    Public Sub QueryStringDirectory_IsReadOnPageLoadComplete()
        Dim ds As New FolderContentsDataSource()
        ' This parameter takes its value from the "dir" query-string key of the current request.
        ds.SelectParameters.Add(New QueryStringParameter("Directory", "dir"))
        Dim changed As Integer = 0
        AddHandler CType(ds, IDataSource).GetView("").DataSourceViewChanged, Sub(sender, e) changed += 1
        Dim page As New Page()
        page.Controls.Add(ds)
        ' ProcessRequest runs the whole page lifecycle for a request whose query string sets dir.
        ' The test expects exactly one view-changed notification once the parameter picks up that
        ' value.
        CType(page, IHttpHandler).ProcessRequest(New HttpContext(New HttpRequest("Default.aspx", "http://localhost/Default.aspx", "dir=" & _dir), New HttpResponse(New StringWriter())))
        Assert.Equal(1, changed)
    End Sub

End Class
