Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Microsoft.Office.Tools.Ribbon

Public Module OutlookObjLib

    '
    ' ----------
    ' Outlook Object extensions
    ' ---------- 
    '
    Public Function GetParent(ByVal task As Object) As Outlook.Folder
        Dim result As Outlook.Folder = Nothing                 '25jun10

        ' Any failure reading Parent, or a parent that is not a Folder, is swallowed and yields
        ' Nothing, so every caller must check for Nothing.
        Try                 'objects that hit the deletedItems folder may be left with no parent
            Dim t = task.Parent
            If (IsNothing(t) = False) Then result = CType(t, Outlook.Folder)
        Catch ex As Exception

        End Try
        GetParent = result
    End Function

    Function IsAppointment(ByVal OutlookItem As Object) As Boolean
        IsAppointment = (OutlookItem.Class = Outlook.OlObjectClass.olAppointment)
    End Function

    Function SafeSubject(ByVal OutlookItem As Object) As String  ' 16dec8
        SafeSubject = "?"
        Try
            SafeSubject = OutlookItem.Subject
        Catch ex As Exception
            ' A failed read returns the exception text prefixed by "?? " instead of throwing.
            SafeSubject = "?? " & ex.Message
        End Try
    End Function

    '
    ' ---------- Check whether Item has been moved to the Outlook deleted items folder
    '
    Function ItemInDeletedItemsFolder(ByVal item As Object, _
                        ByRef deletedItemsFolderEntryID As String) As Boolean

        Dim result As Boolean = False
        ' With no known Deleted Items ID, or an item without a parent folder, the item is reported
        ' as not deleted.
        If (deletedItemsFolderEntryID.Length > 0) Then      ' have the deleted items folder
            Dim folder As Outlook.Folder = GetParent(item)  ' the item's current parent folder
            If (IsNothing(folder) = False) Then
                ' Entry IDs are compared through the namespace rather than as strings, because
                ' different ID strings can identify the same folder.
                result = (g_nameSpace.CompareEntryIDs(folder.EntryID, deletedItemsFolderEntryID))
            End If
        End If
        ItemInDeletedItemsFolder = result
    End Function

    Function ItemNotInDeletedItemsFolder(ByVal item As Object, _
                        ByRef deletedItemsFolderEntryID As String) As Boolean
        ItemNotInDeletedItemsFolder = (ItemInDeletedItemsFolder(item, _
                                            deletedItemsFolderEntryID) = False)
    End Function

    '
    ' Add the required 'Talneno' UDF to the folder as text, used to tag folders as a
    ' task folder or as its deleted-tasks folder.
    '
    ' Rem - Use this version for cases where the folder may lack this UDF
    '
    Public Sub AddTextUDFtoFolder(ByVal OLfolder As Outlook.MAPIFolder, ByVal UDFname As String)

        Try
            ' A throwaway item carries the field so that it is registered on the folder; the True
            ' argument adds it to the folder fields. The item is then saved, deleted, and found
            ' and deleted again from Deleted Items.
            Dim tempApt = OLfolder.Items.Add()
            Dim UDF As Outlook.UserProperty = tempApt.UserProperties.Add(UDFname, _
                                           Outlook.OlUserPropertyType.olText, True)
            UDF.Value = "@Talneno@"
            tempApt.Subject = "@Talneno@"                  ' set subject so its easy to find
            tempApt.Close(Outlook.OlInspectorClose.olSave)  ' store changes (else discarded)
            tempApt.Delete()                                ' move item to deleted items folder

            ' - FIND the temporary item, in DeletedItems
            tempApt = Nothing
            Dim deletedItemsFolder As Outlook.MAPIFolder = _
                            g_nameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems)
            tempApt = deletedItemsFolder.Items.Find("[Subject]=""@Talneno@""")
            Assert.AssertTrue(tempApt IsNot Nothing, Assert.AssertIDs.ASSERT_729)   ' item must be present
            If (tempApt IsNot Nothing) Then tempApt.Delete() ' remove Delete item, leaving no trace
        Catch ex As Exception
            MsgBoxEx("AddTextUDFtoFolder", UDFname, ex)
        End Try
    End Sub

    Public Sub AddTextUDFtoFolderIfNecessary(ByVal OLfolder As Outlook.MAPIFolder, ByVal UDFname As String)
        ' Add the required 'Talneno' UDF to the folder, but only if not already 
        ' present

        Try

            Dim filter As String = "[" & UDFname & "] = " & """" & "AnyOldText" & """"
            ' Restrict throws when the folder does not define the named field. The filtered result
            ' is discarded, and only that exception decides whether the field gets added. The
            ' compared text is arbitrary.
            OLfolder.Items.Restrict(filter)             ' apply the filter, adding the UDF
        Catch ex As Exception
            AddTextUDFtoFolder(OLfolder, UDFname)       ' then add if not already present
        End Try
    End Sub

    ' Added to avoid compile error in Outlook2013
    Public Function GetStoreDefaultFolder(ByVal store As Outlook.Store, _
                    ByVal folderType As Outlook.OlDefaultFolders) As Outlook.Folder
        '
        ' CONSTRAINT:   Outlook versions above 12 only 
        ' 21-Nov-2013
        '
        GetStoreDefaultFolder = Nothing
        ' At version 12 or below Nothing is returned, so callers must handle it.
        If (OutlookVersionNo > OUTLOOK_2007) Then
            Dim storeObj As Object = store          ' late bound call
            GetStoreDefaultFolder = TryCast(storeObj.GetDefaultFolder(folderType), Outlook.Folder)
        End If
    End Function

End Module
