' Runs an Outlook inspector ribbon for appointments that TalnenoApp recognizes as calendar task
' entries. On load it shows the group, syncs the complete checkbox and the pin button, and keeps
' the appointment so its property-change event is received. Each click handler builds a fresh
' TalnenoApp wrapper from the inspector's current item through CTEfromSender, acts on it, then
' calls Destruct, so no wrapper outlives one call. Errors while reading the current item are
' reported through MsgBoxFuncs and yield Nothing, and every handler then does nothing.
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Office.Interop

Partial Public Class RibbonCTE

    Private m_nameSpace As Outlook.NameSpace
    ''' <summary>
    ''' Set on load so CustomPropertyChange fires; this reference outlives the wrapper that is
    ''' destroyed right after it is taken.
    ''' </summary>
    Private WithEvents m_CTE As Outlook.AppointmentItem
	
	Private Sub RibbonCTE_Load(ByVal sender As Object, ByVal e As RibbonUIEventArgs) Handles MyBase.Load
		' When Context is not an Inspector nothing is set up and the group's visibility is left
		' unchanged.
		Dim inspector As Outlook.Inspector = TryCast(Me.Context, Outlook.Inspector)
		 
		If inspector IsNot Nothing Then
			m_nameSpace = inspector.Application.GetNamespace("MAPI")
		 	Dim CTE As TalnenoApp = CTEfromSender(sender)
		 
		    If CTE IsNot Nothing Then 
		     TalnenoGroup.Visible = True ' We only want to show our group if we're a calendar task appointment 
		     ' Passing False only copies Completed into the checkbox and writes nothing back.
		     SetRibbonCTEcompleteState(CTE, False)
		     SetRibbonCTEpinnedState(CTE)
		     m_CTE = CTE.Appointment ' get reference to current CTE held in current inspector 
		     ' Now once we have a reference for an event, we can clean up and release the wrapper because we have a stored reference. 
		     CTE.Destruct()
		    End If
		End If
	End Sub
	
	Private Sub m_CTE_CustomPropertyChange(name As String) Handles m_CTE.CustomPropertyChange
		Select Case name
		    Case "@Pinned"
		     ' Nothing
		End Select
	End Sub
	
	Private Sub OpenTask(CTE As TalnenoApp)
		Dim myTask As Outlook.TaskItem = ChangeTrackerHelperLib.GetTask(CTE, ChangeTrackerHelperLib.FindTaskID.FT8)
		
		' If no task is found nothing happens and the appointment stays open.
		If myTask IsNot Nothing Then 
			' When closeCTE is set, the appointment is saved and closed before the task is shown.
			If TalnenoSetting.closeCTE Then CTE.Appointment.Close(Outlook.OlInspectorClose.olSave)
			myTask.Display()
		End If
	End Sub
	
	Private Function CurrentApp() As Outlook.AppointmentItem
		Dim v_app As Outlook.AppointmentItem = Nothing
		 
		Try
			' A Context that is not an Inspector, or a current item that is not an appointment,
			' throws here or at the DirectCast; the error is reported and Nothing is returned.
			Dim insp As Outlook.Inspector = Context
			Dim lApp As Object = insp.CurrentItem
			
			If lApp IsNot Nothing Then v_app = DirectCast(lApp, Outlook.AppointmentItem) ' Set reference to our appointment 
		    
		Catch ex As Exception
			MsgBoxFuncs.MsgBoxEx("CurrentApp", "", ex)
		End Try
		 
		Return v_app
	End Function
	
	Private Function CTEfromSender(ByVal sender As Object) As TalnenoApp
		Dim CTE As TalnenoApp = Nothing 
		
		Try
			Dim v_app As Outlook.AppointmentItem = CurrentApp()
			
			If v_app IsNot Nothing Then
		    CTE = New TalnenoApp(v_app)
		    
		    ' Non-CTE appointments have their wrapper released at once, so callers receive
		    ' Nothing.
		    If CTE.IsNotCTE() Then
		     CTE.Destruct()
		     CTE = Nothing
		    End If
		End If
			
		Catch ex As Exception
			MsgBoxFuncs.MsgBoxEx("CTEfromSender", "", ex)
		End Try
	   
		Return CTE
	End Function
	
	Private Sub RibbonOpenTask_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles rbnOpenTask.Click
		Dim CTE As TalnenoApp = CTEfromSender(sender)
		If CTE IsNot Nothing Then
		    OpenTask(CTE)
		    CTE.Destruct()
		End If
	End Sub

	Private Sub RibbonCTEcomplete_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles rbnCTEcomplete.Click
		Dim CTE As TalnenoApp = CTEfromSender(sender)
		If CTE IsNot Nothing Then
		    SetRibbonCTEcompleteState(CTE, True)
		    CTE.Destruct()
		End If 
	End Sub
	
	Private Sub SetRibbonCTEcompleteState(CTE As TalnenoApp, toggle As Boolean)
		Dim tick As Boolean = CTE.Completed
		
		' With Completed True and toggle True, tick becomes False, the checkbox is cleared and
		' SetCompleted(False) is saved.
		If toggle Then tick = Not tick
		rbnCTEcomplete.Checked = tick
		If toggle Then CTE.SetCompleted(tick, SetUDFcaller.SetUDF_19)
	End Sub
	
	Private Sub rbnCTEpinned_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles rbnCTEpinned.Click
		Dim CTE As TalnenoApp = CTEfromSender(sender)
		If CTE IsNot Nothing Then 
		    ' Pinned is flipped first, so the prefix and the button both reflect the new value.
		    CTE.SetPinned(Not CTE.Pinned, SetUDFcaller.SetUDF_84)
		    ChangeTrackerHelperLib.SetCtePinnedPrefix(CTE)
		    SetRibbonCTEpinnedState(CTE)
		    CTE.Destruct()
		End If
	End Sub
	
	Private Sub SetRibbonCTEpinnedState(CTE As TalnenoApp)
		If CTE.Pinned Then
		    rbnCTEpinned.Label = "Pinned" 
		    rbnCTEpinned.SuperTip = "Unpin this calendar task entry and allow Talneno to schedule this work"
		    rbnCTEpinned.Image = My.Resources.Resources.pinned
		Else
		    rbnCTEpinned.Label = "Pin     "
		    rbnCTEpinned.SuperTip = "Pin this calendar task entry to its current position"  
		    rbnCTEpinned.Image = My.Resources.Resources.pin
		End If
	End Sub
	
End Class
