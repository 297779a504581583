' A WinForms user control, exposed to COM, that hosts a dataset browser and passes each of its
' notifications to the host through the BrowserEvent event. On load it asks the host to hide its
' database window. It then chooses a child view from the database name in the preferences. Four
' named sources each get a tree list wired through a repository, a service and a presenter, and
' any other name gets a search control. Resizing keeps the hosted children filling the control,
' and destroying the handle tells the host to exit.
Imports System.Windows
Imports System.Windows.Forms
Imports GalnoRia.SDMXServerDatabase
Imports EViewsEdx
Imports System.IO

<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComSourceInterfaces(GetType(EViewsEdxNet.IDatabaseBrowserEvents))>
Partial Public Class BrowseControl
    Inherits UserControl
    Implements IDatabaseBrowser

    ''' <summary>
    ''' Shared by every instance, so once any control shows the search view this stays True for all
    ''' of them.
    ''' </summary>
    Public Shared sbDisplayed As Boolean = False
    Private mPrefs As SDMXPrefs
    Private source As ICategorySource = Nothing
    Public appDataFoder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

    Public Interface ICategorySource
        Sub PrepareBrowserSelection(selectedSeries As Hashtable)
    End Interface

    Public Event BrowserEvent(commandId As MessageId, commandArgs As Object, ByRef Result As Object)
    ''' <summary>
    ''' Every incoming host message is ignored and answered with Nothing.
    ''' </summary>
    Public Function EViewsEvent(id As MessageId, commandArgs As Object) As Object Implements IDatabaseBrowser.EViewsEvent
        Return Nothing
    End Function

    'this should ideally receive a connection source factory
    Public Sub New(dataSource As ICategorySource, ByRef rPrefs As SDMXPrefs)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mPrefs = rPrefs
        source = dataSource
        ' Takes the parent of the roaming folder, so a path like ...\AppData\Roaming becomes
        ' ...\AppData\ev_temp.
        Dim appFolder As String = System.IO.Directory.GetParent(appDataFoder).ToString
        appDataFoder = $"{appFolder}\ev_temp"
    End Sub

    Private Sub BrowseControl_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.SendMessage(EViewsEdx.MessageId.HideDbWin)

        ' The match is exact and case-sensitive, so any other value, including an empty one, falls
        ' through to the search view.
        Select Case mPrefs.dbName
            Case "Eurostat"
                Dim ctrlDatasetList As New TreeDatasetListView
                Dim eurostatRepo As New EurostatRepository(mPrefs.ServerURL)
                Dim SDMXServ As New EurostatService(eurostatRepo)
                Dim p As New TreeDatasetListPresenter(ctrlDatasetList, SDMXServ, Me, mPrefs)
                Me.Controls.Add(ctrlDatasetList)
            Case "ECB"
                Dim ctrlDatasetList As New TreeDatasetListView
                Dim ECBRepo As New ECBRepository(mPrefs.ServerURL)
                Dim SDMXServ As New ECBService(ECBRepo)
                Dim p As New TreeDatasetListPresenter(ctrlDatasetList, SDMXServ, Me, mPrefs)
                Me.Controls.Add(ctrlDatasetList)
            Case "OECD"
                Dim ctrlDatasetList As New TreeDatasetListView
                Dim OECDRepo As New OECDRepository(mPrefs.ServerURL)
                Dim SDMXServ As New OECDService(OECDRepo)
                Dim p As New TreeDatasetListPresenter(ctrlDatasetList, SDMXServ, Me, mPrefs)
                Me.Controls.Add(ctrlDatasetList)
            Case "StatCan"
                Dim ctrlDatasetList As New TreeDatasetListView
                Dim CanadaRepo As New StatCanadaRepository(mPrefs.ServerURL)
                Dim SDMXServ As New StatCanService(CanadaRepo)
                Dim p As New TreeDatasetListPresenter(ctrlDatasetList, SDMXServ, Me, mPrefs)
                Me.Controls.Add(ctrlDatasetList)
            Case Else
                Dim ctrlSearchDatasets As New ucSearchDatasets(Me, mPrefs)
                sbDisplayed = True
                Me.Controls.Add(ctrlSearchDatasets)
        End Select
        ' Reports the size captured on the first resize as "WIDTHxHEIGHT", for example "640x480".
        Me.SendMessage(EViewsEdx.MessageId.UserControlSize, mInitialWidth.ToString & "x" & mInitialHeight.ToString)

    End Sub

    Public Sub NotifyTheSelection()
        Me.SendMessage(EViewsEdx.MessageId.PreviewSelected)
    End Sub

    Public Sub NotifySeleted()
        Me.SendMessage(EViewsEdx.MessageId.CopySelected)
    End Sub

    Public Sub HideDBWindow()
        Me.Controls.Clear()
    End Sub

    Public Sub NotifyDrag(commandId As EViewsEdx.MessageId)
        Me.SendMessage(commandId)
    End Sub

    Public Sub NotifySizeChange(vsSize As String)
        Me.SendMessage(EViewsEdx.MessageId.UserControlSize, vsSize)
    End Sub

    ''' <summary>
    ''' The source fills the caller's table. The result is False when the table is Nothing or was
    ''' left empty.
    ''' </summary>
    Public Function PrepareCurrentSelection(ByRef SelectedSeries As System.Collections.Hashtable) As Boolean
        source.PrepareBrowserSelection(SelectedSeries)

        Return SelectedSeries IsNot Nothing AndAlso SelectedSeries.Count > 0
    End Function

    ''' <summary>
    ''' Result is passed ByRef to the handlers, so a handler can set the reply. It stays Nothing
    ''' when no handler sets it.
    ''' </summary>
    Public Function SendMessage(commandId As EViewsEdx.MessageId, Optional commandArgs As Object = Nothing) As Object
        Dim Result As Object = Nothing
        RaiseEvent BrowserEvent(commandId, commandArgs, Result)
        Return Result
    End Function
    Dim mInitialWidth As Integer = 0
    Dim mInitialHeight As Integer = 0
    Private Sub BrowseControl_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        ' A width of zero means no size has been captured yet. If the first size has zero width,
        ' the capture is tried again on the next resize.
        If mInitialWidth = 0 Then
            mInitialWidth = Me.Width
            mInitialHeight = Me.Height
        End If
        For Each ctl As Control In Me.Controls
            ' Only these three hosted view types are stretched to the control's full size.
            If TypeOf (ctl) Is ucSearchDatasets Or TypeOf (ctl) Is ucSearchSeries Or TypeOf (ctl) Is TreeDatasetListView Then
                ctl.Size = Me.Size
            End If
        Next
    End Sub

    ''' <summary>
    ''' Losing the window handle is treated as the browser closing, so the host is told to exit.
    ''' </summary>
    Private Sub BrowseControl_HandleDestroyed(sender As Object, e As EventArgs) Handles MyBase.HandleDestroyed
        Me.SendMessage(EViewsEdx.MessageId.Exit)
    End Sub

End Class
