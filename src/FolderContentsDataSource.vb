#Region " Imports "

Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Data

#End Region

#Region " FolderContentsDataSource "

''' <summary>
''' Lists the entries of one file-system folder as a data source for ASP.NET data-bound controls,
''' and lets those controls rename or delete entries. The control lazily creates a single view,
''' which reads the folder named by the "Directory" select parameter, fills a table with each
''' entry's name, size, timestamps and folder flag, and returns it as a sorted DataView. Select,
''' update and delete each trap their exception, raise the matching owner event with a status
''' object, and rethrow only when no handler set ExceptionHandled. Parameter values are refreshed
''' after the page's LoadComplete, and any change raises the view's changed event so bound controls
''' select again.
''' </summary>
<PersistChildren(False), ParseChildren(True), DefaultProperty("SelectParameters")> _
Public Class FolderContentsDataSource
    Inherits System.Web.UI.DataSourceControl

#Region " Private Members "

    ''' <summary>
    ''' Created on first use by FolderContentsView and kept for the control's lifetime, so every
    ''' caller shares one view.
    ''' </summary>
    Private _folderContentsView As FolderContentsDataSourceView
    ''' <summary>
    ''' Stays Nothing until SelectParameters is read, so the state and update code below skips it
    ''' when no parameters were declared.
    ''' </summary>
    Private _selectParameters As ParameterCollection

#End Region

    ''' <summary>
    ''' The view is always built with the name "System", whatever name GetView was asked for.
    ''' </summary>
    Private ReadOnly Property FolderContentsView() As FolderContentsDataSourceView
        Get
            If _folderContentsView Is Nothing Then
                _folderContentsView = New FolderContentsDataSourceView(Me, "System")
            End If
            Return _folderContentsView
        End Get
    End Property

    <PersistenceMode(PersistenceMode.InnerProperty)> _
    Public ReadOnly Property SelectParameters() As ParameterCollection
        Get
            ' Wiring happens once, at creation, so each later parameter change reaches
            ' OnParametersChanged.
            If _selectParameters Is Nothing Then
                _selectParameters = New ParameterCollection()
                AddHandler _selectParameters.ParametersChanged, AddressOf OnParametersChanged
                ' If the collection is first created after tracking has begun, tracking is started
                ' here; otherwise its later changes would not be saved to view state.
                If IsTrackingViewState Then
                    CType(_selectParameters, IStateManager).TrackViewState()
                End If
            End If
            Return _selectParameters
        End Get
    End Property

    ''' <summary>
    ''' Evaluates every select parameter against the current request and returns the "Directory"
    ''' value. A null parameter value comes back as Nothing, which the update and delete paths
    ''' reject; with no such parameter a fixed fallback path is used.
    ''' </summary>
    Public Function GetSelectedDirectory() As String
        If Not _selectParameters Is Nothing Then
            Dim p As Parameter = _selectParameters("Directory")
            If Not p Is Nothing Then
                Return CStr(_selectParameters.GetValues(Context, Me)(p.Name))
            End If
        End If
        Return "C:\"
    End Function

#Region " GetView "

    ' Return the view
    Protected Overrides Function GetView(ByVal viewName As String) As System.Web.UI.DataSourceView
        ' Accepts an empty name or "DefaultViewName" in any letter case; any other name throws.
        If String.IsNullOrEmpty(viewName) Or (String.Compare(viewName, "DefaultViewName", True) = 0) Then
            Return FolderContentsView
        Else
            Throw New ArgumentOutOfRangeException("viewName")
        End If
    End Function

    Protected Overrides Function GetViewNames() As ICollection
        Return New String() {"DefaultViewName"}
    End Function

    ' Selected notifications
    Public Event Selected As FolderContentsDataSourceStatusEventHandler
    Public Sub OnSelected(ByVal e As FolderContentsDataSourceStatusEventArgs)
        RaiseEvent Selected(Me, e)
    End Sub

    ' Updated notifications
    Public Event Updated As FolderContentsDataSourceStatusEventHandler
    Public Sub OnUpdated(ByVal e As FolderContentsDataSourceStatusEventArgs)
        RaiseEvent Updated(Me, e)
    End Sub

    ' Deleted notifications
    Public Event Deleted As FolderContentsDataSourceStatusEventHandler
    Public Sub OnDeleted(ByVal e As FolderContentsDataSourceStatusEventArgs)
        RaiseEvent Deleted(Me, e)
    End Sub

#End Region

#Region " Serialization "

    ' Load the state
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        ' savedState is the array built by SaveViewState: slot 0 holds the base state, slot 1 the
        ' parameter state. The base loader is called even with Nothing.
        Dim stateBaseState As Object = Nothing
        If savedState IsNot Nothing Then
            stateBaseState = savedState(0)

            If savedState(1) IsNot Nothing Then
                ' Reading SelectParameters here creates the collection if needed, so saved
                ' parameter state is restored even before markup touches it.
                CType(SelectParameters, IStateManager).LoadViewState(savedState(1))
            End If
        End If
        MyBase.LoadViewState(stateBaseState)
    End Sub

    ' Update parameter values once the page has loaded
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        ' LoadComplete runs after postback data and control events are processed, so parameters
        ' bound to controls or the request read their final values.
        AddHandler Page.LoadComplete, AddressOf OnPageLoadComplete
    End Sub

    ' Update parameter values from request automatically
    Private Sub OnPageLoadComplete(ByVal sender As Object, ByVal e As EventArgs)
        If Not _selectParameters Is Nothing Then
            ' UpdateValues raises ParametersChanged when any value differs from the stored one,
            ' which leads to OnParametersChanged below.
            _selectParameters.UpdateValues(Context, Me)
        End If
    End Sub

    ' Notify when parameters change
    Private Sub OnParametersChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Raising the view's changed event makes bound controls request a fresh select.
        FolderContentsView.RaiseChangedEvent()
    End Sub

    ' Save the state
    Protected Overrides Function SaveViewState() As Object
        ' Slot positions must match those read in LoadViewState.
        Dim saveState(3) As Object
        saveState(0) = MyBase.SaveViewState()
        If Not _selectParameters Is Nothing Then
            saveState(1) = DirectCast(_selectParameters, IStateManager).SaveViewState()
        End If

        Return saveState
    End Function

    ' Track the state
    Protected Overrides Sub TrackViewState()
        MyBase.TrackViewState()

        If Not _selectParameters Is Nothing Then
            CType(_selectParameters, IStateManager).TrackViewState()
        End If
    End Sub

#End Region

End Class
#End Region

#Region " FolderContentsDataSourceStatusEventArgs "

''' <summary>
''' Carries the exception, if any, from a select, update or delete to handlers; a handler sets
''' ExceptionHandled to stop the view from rethrowing it.
''' </summary>
Public Class FolderContentsDataSourceStatusEventArgs
    Inherits EventArgs

#Region " Private Members "

    Private _exception As Exception
    Private _exceptionHandled As Boolean

#End Region

    Public ReadOnly Property Exception() As Exception
        Get
            Return _exception
        End Get
    End Property

    Public Property ExceptionHandled() As Boolean
        Get
            Return _exceptionHandled
        End Get
        Set(ByVal value As Boolean)
            _exceptionHandled = value
        End Set
    End Property

    ''' <summary>
    ''' ex is Nothing when the operation succeeded; ExceptionHandled always starts False.
    ''' </summary>
    Public Sub New(ByVal ex As Exception)
        Me._exception = ex
        Me._exceptionHandled = False
    End Sub

End Class

Public Delegate Sub FolderContentsDataSourceStatusEventHandler(ByVal sender As Object, ByVal e As FolderContentsDataSourceStatusEventArgs)

#End Region

#Region " FolderContentsDataSourceView "

''' <summary>
''' Performs the folder reads, renames and deletes for FolderContentsDataSource, reaching the owner
''' for the selected directory and for raising its events.
''' </summary>
Public Class FolderContentsDataSourceView
    Inherits System.Web.UI.DataSourceView

#Region " Private Members "

    Private _owner As FolderContentsDataSource

#End Region

#Region " Constructor "

    Public Sub New(ByVal owner As System.Web.UI.IDataSource, ByVal viewName As String)
        MyBase.New(owner, viewName)
        ' The cast throws if the owner is not a FolderContentsDataSource.
        Me._owner = CType(owner, FolderContentsDataSource)
    End Sub

#End Region

    ''' <summary>
    ''' Only raises the changed event; the name passed in is not stored.
    ''' </summary>
    Public Sub SetViewName(ByVal viewName As String)
        Me.RaiseChangedEvent()
    End Sub

#Region " Select "

    ''' <summary>
    ''' Sorting is done by the DataView that ExecuteSelect returns.
    ''' </summary>
    Public Overrides ReadOnly Property CanSort() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh table on every call; nothing is cached between selects.
    ''' </summary>
    Protected Overrides Function ExecuteSelect(ByVal arguments As System.Web.UI.DataSourceSelectArguments) As System.Collections.IEnumerable
        ' Set up results table
        Dim dt As DataTable = New DataTable
        dt.Columns.Add("Name", Type.GetType("System.String"))
        dt.Columns.Add("Size", Type.GetType("System.Int64"))
        dt.Columns.Add("Modified", Type.GetType("System.DateTime"))
        dt.Columns.Add("Created", Type.GetType("System.DateTime"))
        dt.Columns.Add("Accessed", Type.GetType("System.DateTime"))
        dt.Columns.Add("IsFolder", Type.GetType("System.Boolean"))

        Dim result As DataView = Nothing
        Dim caughtException As Exception = Nothing

        Try
            Dim dir As DirectoryInfo
            Dim entities As FileSystemInfo()
            dir = New DirectoryInfo(Me._owner.GetSelectedDirectory)
            entities = dir.GetFileSystemInfos()

            Dim entityInfo As FileSystemInfo
            For Each entityInfo In entities
                'Get both files and folders in the selected directory
                Dim row As DataRow
                row = dt.NewRow()
                row("Name") = entityInfo.Name
                ' Folders are detected by the Directory attribute flag and are given size 0.
                If ((entityInfo.Attributes And System.IO.FileAttributes.Directory) <> 0) Then
                    row("Size") = 0
                    row("IsFolder") = True
                Else
                    ' Non-directory entries come back as FileInfo, whose Length is the file size
                    ' in bytes.
                    row("Size") = DirectCast(entityInfo, FileInfo).Length
                    row("IsFolder") = False
                End If
                row("Modified") = entityInfo.LastWriteTime
                row("Created") = entityInfo.CreationTime
                row("Accessed") = entityInfo.LastAccessTime

                dt.Rows.Add(row)
            Next entityInfo

            result = New DataView(dt)
            ' A sort expression such as "Size DESC" goes straight to DataView.Sort; an empty one
            ' keeps the folder's listing order.
            result.Sort = arguments.SortExpression

        Catch ex As Exception
            caughtException = ex
        End Try

        ' Raise trapped Selected event
        Dim eventArgs As FolderContentsDataSourceStatusEventArgs = New FolderContentsDataSourceStatusEventArgs(caughtException)
        OnSelected(eventArgs)

        ' If exception thrown but not handled, throw it
        If Not caughtException Is Nothing And Not eventArgs.ExceptionHandled Then
            ' When a handler marked the error handled, Nothing is returned instead of a view.
            Throw caughtException
        End If

        ' Return the results
        Return result
    End Function

    Public Sub OnSelected(ByVal e As FolderContentsDataSourceStatusEventArgs)
        _owner.OnSelected(e)
    End Sub

#End Region

#Region " Update "

    ''' <summary>
    ''' Renames the entry named by oldValues("Name") to values("Name") inside the selected
    ''' directory; keys are not used. For example, in folder C:\Data, old "a.txt" and new "b.txt"
    ''' move C:\Data\a.txt to C:\Data\b.txt.
    ''' </summary>
    Protected Overrides Function ExecuteUpdate(ByVal keys As System.Collections.IDictionary, ByVal values As System.Collections.IDictionary, ByVal oldValues As System.Collections.IDictionary) As Integer
        ' Throw exception if parameters not provided
        If _owner.GetSelectedDirectory Is Nothing Then
            Throw New InvalidOperationException("Select parameter missing")
        End If

        ' A missing old name throws at once, before any event is raised.
        If oldValues("Name") Is Nothing Then
            Throw New InvalidOperationException("Update parameter missing")
        End If

        ' Set up exception and changed rows
        Dim caughtException As Exception = Nothing
        Dim affectedRows As Integer

        ' Verify new name
        If values("Name") Is Nothing OrElse values("Name") = "" Then
            ' An empty new name is routed through the Updated event like any file-system error, so
            ' a handler can suppress it.
            caughtException = New InvalidOperationException("New name is invalid")
        Else
            ' Rename file/folder
            Try
                ' Make new full pathname
                Dim oldFilePath As String = CombineEntryPath(_owner.GetSelectedDirectory, CStr(oldValues("Name")))
                ' CombineEntryPath runs inside the Try, so a name pointing outside the folder also
                ' reaches the Updated event.
                Dim filePath As String = CombineEntryPath(_owner.GetSelectedDirectory, CStr(values("Name")))
                ' The old path decides whether a folder or a file is moved; File.Move throws if
                ' the target file already exists.
                If Directory.Exists(oldFilePath) Then
                    Directory.Move(oldFilePath, filePath)
                Else
                    File.Move(oldFilePath, filePath)
                End If
            Catch ex As Exception
                caughtException = ex
            End Try
        End If

        ' Raise trapped event
        Dim eventArgs As FolderContentsDataSourceStatusEventArgs = New FolderContentsDataSourceStatusEventArgs(caughtException)
        OnUpdated(eventArgs)

        ' If exception thrown but not handled, throw it
        If Not caughtException Is Nothing And Not eventArgs.ExceptionHandled Then
            Throw caughtException
        ElseIf caughtException Is Nothing Then
            ' affectedRows stays 0 when an error was handled, and becomes 1 only on success.
            affectedRows = 1
        End If
        Return affectedRows
    End Function

    Public Sub OnUpdated(ByVal e As FolderContentsDataSourceStatusEventArgs)
        _owner.OnUpdated(e)
    End Sub

#End Region

#Region " Delete "

    ''' <summary>
    ''' Deletes the entry named by oldValues("Name") in the selected directory, with the same checks
    ''' and event flow as ExecuteUpdate.
    ''' </summary>
    Protected Overrides Function ExecuteDelete(ByVal keys As System.Collections.IDictionary, ByVal oldValues As System.Collections.IDictionary) As Integer
        ' Throw exception if parameters not provided
        If _owner.GetSelectedDirectory Is Nothing Then
            Throw New InvalidOperationException("Select parameter missing")
        End If

        If oldValues("Name") Is Nothing Then
            Throw New InvalidOperationException("Delete parameter missing")
        End If

        ' Set up exception and changed rows
        Dim fileName As String = CStr(oldValues("Name"))
        Dim caughtException As Exception = Nothing
        Dim affectedRows As Integer
        'Delete file
        Try
            Dim filePath As String = CombineEntryPath(_owner.GetSelectedDirectory, fileName)
            If Directory.Exists(filePath) Then
                ' Directory.Delete without the recursive flag throws for a folder that is not
                ' empty; that exception goes to the Deleted event.
                Directory.Delete(filePath)
            Else
                File.Delete(filePath)
            End If
        Catch ex As Exception
            caughtException = ex
        End Try
        ' Raise trapped event
        Dim eventArgs As FolderContentsDataSourceStatusEventArgs = New FolderContentsDataSourceStatusEventArgs(caughtException)
        OnDeleted(eventArgs)

        ' If exception thrown but not handled, throw it
        If Not caughtException Is Nothing And Not eventArgs.ExceptionHandled Then
            Throw caughtException
        ElseIf caughtException Is Nothing Then
            affectedRows = 1
        End If
        Return affectedRows
    End Function

    Public Sub OnDeleted(ByVal e As FolderContentsDataSourceStatusEventArgs)
        _owner.OnDeleted(e)
    End Sub

    ''' <summary>
    ''' Returns the full path of entryName and throws unless it sits directly in directoryPath. With
    ''' C:\Data, "report.txt" gives C:\Data\report.txt; "..\x" resolves to C:\x whose parent C:\
    ''' differs, and "sub\x" has parent C:\Data\sub, so both throw.
    ''' </summary>
    Private Function CombineEntryPath(ByVal directoryPath As String, ByVal entryName As String) As String
        Dim basePath As String = directoryPath
        ' An empty directory falls back to the process's current directory.
        If String.IsNullOrEmpty(basePath) Then
            basePath = "."
        End If
        Dim fullDir As String = Path.GetFullPath(basePath)
        Dim fullPath As String = Path.GetFullPath(Path.Combine(fullDir, entryName))
        Dim parentDir As String = Path.GetDirectoryName(fullPath)
        Dim separators As Char() = New Char() {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}
        ' Trailing separators are trimmed before the case-insensitive compare, so a root such as
        ' C:\ still matches the parent C:\ of C:\a.txt.
        If parentDir Is Nothing OrElse Not String.Equals(parentDir.TrimEnd(separators), fullDir.TrimEnd(separators), StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Name must refer to an entry of the selected directory")
        End If
        Return fullPath
    End Function

#End Region

#Region " Sort Property Descriptor "

    ''' <summary>
    ''' Returns the first descriptor whose name matches sortExpression ignoring case, or Nothing if
    ''' none does.
    ''' </summary>
    Private Function GetSortPropertyDescriptor(ByVal descriptors As PropertyDescriptorCollection, _
            ByVal sortExpression As String) As PropertyDescriptor

        For Each pd As PropertyDescriptor In descriptors
            If pd.Name.Equals(sortExpression, StringComparison.InvariantCultureIgnoreCase) Then
                Return pd
            End If
        Next

        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Callable from the owner control, since OnDataSourceViewChanged itself is protected.
    ''' </summary>
    Public Sub RaiseChangedEvent()
        MyBase.OnDataSourceViewChanged(EventArgs.Empty)
    End Sub

End Class

#End Region
