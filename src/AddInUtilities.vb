' Exposes the add-in to COM callers through IAddInUtilities, and forwards each call either to the
' ThisAddIn instance given to the constructor or to the shared objects in GlobalLists. The Started
' and Ended pairs only flip Boolean flags on ThisAddIn, so a caller must make the matching Ended
' call or the flag stays set. ReloadOptions refreshes settings in a fixed order, and GetTaskInfo
' returns category or project text chosen by an integer code.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' ClassInterfaceType.None means COM gets no generated class interface, so only members declared on
''' IAddInUtilities can be called through COM.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None)> Public Class AddInUtilities : Implements IAddInUtilities

  ' http://wyday.com/blog/2011/create-add-in-for-microsoft-outlook-2010-or-earlier/
  ' http://stackoverflow.com/questions/5461637/is-it-possible-to-create-a-com-interop-visible-type-in-a-vsto-addin
  ' http://msdn.microsoft.com/en-us/office/aa905533.aspx
  ' http://msdn.microsoft.com/en-us/library/aa678812.aspx
  ' How to Develop COM Add-Ins http://msdn.microsoft.com/en-us/library/aa537164(v=office.11).aspx
  ' http://msdn.microsoft.com/en-us/library/bb332054(v=office.11).aspx

  Private m_thisAddIn As ThisAddIn

  Public Sub New(ByVal thisAddIn As ThisAddIn)
    m_thisAddIn = thisAddIn
  End Sub

  ''' <summary>
  ''' The cache reset must run first, so that the handler setup, label reload and folder setup after
  ''' it read the freshly reloaded option values.
  ''' </summary>
  Public Sub ReloadOptions() Implements IAddInUtilities.ReloadOptions

    ' Reset Outlook setting cache so it picks up reloaded values.
    TalnenoSetting.InvalidateSettingsCache()

    m_thisAddIn.SetupItemsEventHandlers()

    ' Might have changed the application label via Options Dialog 
    ' therefore need to recreate the reverse label to application string - this is in ChangeTracker.
    ChangeTrackerHelperLib.ReloadAppLabel()

    ' Use the new labels for various flags.
    GlobalLists.g_openTaskList.SetFolders()

  End Sub

  Public Sub TaskUpdateStarted() Implements IAddInUtilities.TaskUpdateStarted

    m_thisAddIn.TaskUpdateInProgress = True

  End Sub

  Public Sub TaskUpdateEnded() Implements IAddInUtilities.TaskUpdateEnded

    m_thisAddIn.TaskUpdateInProgress = False

  End Sub

  Public Sub CTEUpdateStarted() Implements IAddInUtilities.CTEUpdateStarted

    m_thisAddIn.CTEUpdateInProgress = True

  End Sub

  Public Sub CTEUpdateEnded() Implements IAddInUtilities.CTEUpdateEnded

    m_thisAddIn.CTEUpdateInProgress = False

  End Sub

  Public Sub ClearOpenTaskList() Implements IAddInUtilities.ClearOpenTaskList

    GlobalLists.g_openTaskList.ClearOpenTaskList()

  End Sub

  Public Sub RegenerateList() Implements IAddInUtilities.RegenerateList

    GlobalLists.g_openTaskList.RegenerateList(GlobalLists.g_Outlook)

  End Sub

  Public Sub UpdateCTElabels() Implements IAddInUtilities.UpdateCTElabels

    m_thisAddIn.UpdateCTElabels()

  End Sub

  Public Function GetTaskInfo(ByVal whichInfo As Integer) As String Implements IAddInUtilities.GetTaskInfo

    ' The empty string is the result for any code other than the two TaskInfoType values. For
    ' example, whichInfo 1 returns the project text, while 2 shows an information message naming
    ' the bad value and returns "".
    GetTaskInfo = ""
    Select Case whichInfo
      Case IAddInUtilities.TaskInfoType.infoCategories
        GetTaskInfo = OutlookLib.GetTaskCategories()

      Case IAddInUtilities.TaskInfoType.infoProjects
        GetTaskInfo = OutlookLib.GetTaskProjects()

      Case Else
        MsgBoxFuncs.MsgBoxOK("GetTaskInfo invalid whichInfo: " & whichInfo.ToString(), MessageBoxIcon.Asterisk)
    End Select

  End Function

  Public ReadOnly Property Version() As String Implements IAddInUtilities.Version

    Get
      ' A fixed literal, so the reported text never depends on settings or on the running Outlook.
      Const theVersion As String = "4.0"

      Return theVersion
    End Get
  End Property

End Class

<ComVisible(True)> Public Interface IAddInUtilities
  Sub ReloadOptions()
  Sub TaskUpdateStarted()
  Sub TaskUpdateEnded()
  Sub CTEUpdateStarted()
  Sub CTEUpdateEnded()
  Sub ClearOpenTaskList()
  Sub RegenerateList()
  Sub UpdateCTElabels()
  Function GetTaskInfo(ByVal whichInfo As Integer) As String
  ReadOnly Property Version() As String
  Enum TaskInfoType
    infoCategories = 0
    infoProjects = 1
  End Enum
End Interface
