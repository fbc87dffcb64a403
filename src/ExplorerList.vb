' Watches each open Outlook explorer window. ExplorerList gives every explorer an ExplorerTracker
' under a rising integer ID, and the tracker removes itself by that ID when its window closes.
' While the current folder holds task items, folder switches and selection changes regenerate the
' shared open-task list. On Outlook 2007 a folder switch also ensures a tagged command bar button
' exists, reusing one found by name or tag before creating one.
Imports Microsoft.Office.Interop
Imports Office = Microsoft.Office.Core

Public Class ExplorerTracker

  Private Const TALNENO_CMD_BAR_NAME As String = "Talneno"
  Private Const TALNENO_BTN_TAG As String = "Talneno"

  Private m_Outlook As Outlook.Application
  Private WithEvents m_explorer As Outlook.Explorer
  Private m_ID As Integer
  ''' <summary>
  ''' True only while the explorer's current folder defaults to task items; it decides whether
  ''' selection changes rebuild the task list.
  ''' </summary>
  Private m_trackingOn As Boolean

  Public Sub New(ByVal OL As Outlook.Application, ByVal Explorer As Outlook.Explorer, ByVal ID As Integer)
    m_Outlook = OL
    m_explorer = Explorer
    m_btnTalneno = Nothing
    m_ID = ID
    m_trackingOn = False
    If Explorer IsNot Nothing Then
      Dim FolderType As Outlook.OlItemType
      Dim folder As Outlook.MAPIFolder = Explorer.CurrentFolder
      If folder IsNot Nothing Then
        FolderType = folder.DefaultItemType
        m_trackingOn = (FolderType = Outlook.OlItemType.olTaskItem)
      End If
    End If
  End Sub

  Private Sub m_Explorer_Close() Handles m_explorer.Close
    DB.DBX.debugOutln("m_Explorer_Close")
    ' Removal uses the ID given at construction. ExplorerList.Remove asserts if that ID is no
    ' longer in its dictionary.
    GlobalLists.g_explorerList.Remove(m_ID)
    ' Setting the WithEvents field to Nothing detaches this tracker's Close, FolderSwitch and
    ' SelectionChange handlers.
    m_explorer = Nothing
    If GlobalLists.g_openTaskList IsNot Nothing Then
      GlobalLists.g_openTaskList.DebugOut(m_Outlook, "OpenTaskList")
    End If
    If GlobalLists.g_openFormRegionList IsNot Nothing Then
      GlobalLists.g_openFormRegionList.DebugOut("OpenFormRegionList")
    End If

    m_Outlook = Nothing
    m_btnTalneno = Nothing
  End Sub


  ''' <summary>
  ''' The list is regenerated on every switch, even into a non-task folder, and this happens before
  ''' the tracking flag is updated for the new folder.
  ''' </summary>
  Private Sub m_Explorer_FolderSwitch() Handles m_explorer.FolderSwitch
    Dim FolderType As Outlook.OlItemType = m_explorer.CurrentFolder.DefaultItemType
    DB.DBX.debugOutln("m_Explorer_FolderSwitch " & FolderType.ToString())

    ' Force the list to be regenerated when the folder is switched.
    GlobalLists.g_openTaskList.RegenerateList(m_Outlook)

    ' Set the tracking state of the new folder.
    m_trackingOn = (FolderType = Outlook.OlItemType.olTaskItem)

    ' Add Talneno button to CommandBar
    CreateTalnenoToolbarButton()

  End Sub

  Private Sub m_Explorer_SelectionChange() Handles m_explorer.SelectionChange

    ' Selection changes in folders that do not hold tasks are ignored, so they never rebuild the
    ' task list.
    If m_trackingOn Then
      DB.DBX.debugOutln("m_Explorer_SelectionChange")
      GlobalLists.g_openTaskList.RegenerateList(m_Outlook)
    End If

  End Sub

  Private WithEvents m_btnTalneno As Office.CommandBarButton

  Private Sub CreateTalnenoToolbarButton()
    ' Create toolbar button or check for its existence first.
    ' http://msdn.microsoft.com/en-us/library/aa189887.aspx
    ' http://www.codeproject.com/KB/office/Custom_Outlook_Toolbar.aspx
    ' http://support.microsoft.com/kb/288559
    If (OutlookSetting.OutlookVersionNo = OutlookSetting.OUTLOOK_2007) AndAlso (m_btnTalneno Is Nothing) Then
      Dim cmdBars As Office.CommandBars = m_explorer.CommandBars
      If cmdBars IsNot Nothing Then
        ' Check id the CmdBar has already been created.
        m_btnTalneno = TryCast(cmdBars.FindControl(Tag:=TALNENO_BTN_TAG), Office.CommandBarButton)
        If m_btnTalneno Is Nothing Then
          ' Need to create the cmdBar and toolbar button.
          CreateTalnenoToolbar(cmdBars)
          ' Try again - irrespective of whether the call to create the toolbar worked or failed.
          m_btnTalneno = TryCast(cmdBars.FindControl(Tag:=TALNENO_BTN_TAG), Office.CommandBarButton)
        End If
      End If
    End If
  End Sub

  Private Sub CreateTalnenoToolbar(ByVal cmdBars As Office.CommandBars)
    Dim talnenoBar As Office.CommandBar = Nothing
    Try
      ' Item throws when no bar has this name. The Catch then adds a new bar at the top, so an
      ' existing bar is reused rather than duplicated.
      talnenoBar = cmdBars.Item(TALNENO_CMD_BAR_NAME)
    Catch ex As Exception
      talnenoBar = cmdBars.Add(TALNENO_CMD_BAR_NAME, Office.MsoBarPosition.msoBarTop)
    End Try
    If talnenoBar IsNot Nothing Then
      m_btnTalneno = TryCast(talnenoBar.FindControl(Tag:=TALNENO_BTN_TAG),
                                           Office.CommandBarButton)

      If m_btnTalneno Is Nothing Then
        m_btnTalneno = CreateToolbarButton(talnenoBar, "Tas&kline", TALNENO_BTN_TAG,
                                            "Start Talneno and show main dialog.", False,
                                           My.Resources.Talneno_AddIn.TalnenoIconBlue16x16)
        ' The bar is made visible only when the button was created here; if the button already
        ' existed, the bar's visibility is left as it was.
        talnenoBar.Visible = True
      End If
    End If
  End Sub

  Private Function CreateToolbarButton(cmdBar As Office.CommandBar,
                                      caption As String, tag As String, tooltip As String,
                                       beginGroup As Boolean, image As System.Drawing.Bitmap) As Office.CommandBarButton
    Dim talnenoBtn As Office.CommandBarButton = Nothing
    Try
      talnenoBtn = TryCast(cmdBar.Controls.Add(Type:=Office.MsoControlType.msoControlButton),
                            Office.CommandBarButton)
      Dim buttonStyle As Office.MsoButtonStyle = Office.MsoButtonStyle.msoButtonCaption
      If image IsNot Nothing Then
        buttonStyle = Office.MsoButtonStyle.msoButtonIconAndCaption
      End If
      ' It's actually busying itself with a GetPicture call as soon as you set the Style property.
      talnenoBtn.Style = buttonStyle
      talnenoBtn.Caption = caption
      talnenoBtn.Tag = tag
      talnenoBtn.BeginGroup = beginGroup
      talnenoBtn.TooltipText = tooltip
      ' The bundled blue icon is set first, and a supplied image then replaces it, so a button set
      ' up without error ends with a picture.
      talnenoBtn.Picture = PictureConverter.ImageToPictureDisp(My.Resources.Talneno_AddIn.TalnenoIconBlue16x16)

      ' Instead, set it to the required value here.
      talnenoBtn.Style = Office.MsoButtonStyle.msoButtonIconAndCaption
      If image IsNot Nothing Then
        talnenoBtn.Picture = PictureConverter.ImageToPictureDisp(image)
      End If

    Catch ex As System.Exception
      ' Any COM failure while adding or setting up the button is shown to the user. The method
      ' still returns, possibly with a partly set-up button or Nothing.
      MsgBoxFuncs.MsgBoxEx("CreateToolbarButton", "", ex)
    End Try
    Return talnenoBtn
  End Function

  ''' <summary>
  ''' Starts Talneno with an empty argument.
  ''' </summary>
  Private Sub m_btnTalneno_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles m_btnTalneno.Click
    GlobalFuncs.StartTalneno("")
  End Sub

End Class

Public Class ExplorerList

  Private m_Outlook As Outlook.Application

  ''' <summary>
  ''' Shared, so IDs keep rising across all ExplorerList instances: the first explorer gets 1, the
  ''' next 2, and so on.
  ''' </summary>
  Private Shared sm_expID As Integer = 1
  Private m_expList As Dictionary(Of Integer, ExplorerTracker)

  Public Sub New(ByVal OL As Outlook.Application)
    m_expList = New Dictionary(Of Integer, ExplorerTracker)
    m_Outlook = OL
  End Sub

  Public Sub Add(ByVal Explorer As Outlook.Explorer)

    DB.DBX.debugOutln("ExplorerList::Add")

    m_expList.Add(sm_expID, New ExplorerTracker(m_Outlook, Explorer, sm_expID))
    sm_expID += 1

  End Sub

  Public Sub Remove(ByVal expID As Integer)
    DB.DBX.debugOutln("ExplorerList::Remove")
    ' False means the ID was not present, and the assert reports that case instead of letting it
    ' pass silently.
    Dim bRet As Boolean = m_expList.Remove(expID)
    Assert.AssertTrue(bRet, Assert.AssertIDs.ASSERT_702)

  End Sub

End Class
