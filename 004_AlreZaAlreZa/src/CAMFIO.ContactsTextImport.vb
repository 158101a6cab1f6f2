' Imports contacts into the BRITEREX contact store from two sources: a tab-separated text file and
' the default contacts folder of Outlook. The text import reads the file line by line and treats
' the first line as a header. It maps the columns of every other line into one reused CContact,
' saves each through CContacts, and shows the success and error counts in a message box. The
' Outlook import opens Outlook through late-bound COM and passes its contacts folder to
' ImportContactsFromOutlookFolder. Option Compare Text makes the = and <> string tests here
' case-insensitive, which affects header detection and the "0000-00-00" checks.
Option Compare Text

Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Security.Cryptography
Imports IxlaVik
Imports IxlaVik.BRITEREXComponents

Partial Public Class CAMFIO

    ''' <summary>
    ''' Returns True after the whole file is read. If the file does not exist, no Return is reached
    ''' and the default False comes back. Any failure ends the import and is rethrown wrapped, and
    ''' rows saved before the failure stay saved.
    ''' </summary>
    Private Function ImportContactsFromText(ByRef BRITEREXFolder As IxlaVik.BRITEREXComponents.CFolder, ByRef FileName As String) As Boolean
        ' One CContact instance serves every row; each row overwrites every field set below before
        ' it is passed to AddContacts.
        Dim udtContact As IxlaVik.BRITEREXComponents.CContact = New IxlaVik.BRITEREXComponents.CContact
        Dim oContacts As New IxlaVik.BRITEREXComponents.CContacts(m_Session)
        Dim oFolder As New IxlaVik.BRITEREXComponents.CFolder
        Dim oFolders As New IxlaVik.BRITEREXComponents.CFolders(m_Session)
        Dim sRet As String = ""
        Dim nSuccess As Integer = 0
        Dim nErrors As Integer = 0
        Try
            ' For a missing file, control goes straight to Finally, so the message reports 0
            ' imported and 0 errors.
            If File.Exists(FileName) Then
                Dim objReader As StreamReader
                objReader = File.OpenText(FileName)

                Dim oTexts As New ArrayList
                Dim sCurLine As String
                Dim sRecord
                Dim sSeparator As String = vbTab

                Do
                    sCurLine = objReader.ReadLine
                    ' A String compared with Nothing is compared as "", so an empty line is passed
                    ' over. Only the end of the file, where ReadLine returns Nothing, ends the loop.
                    If sCurLine <> Nothing Then
                        oTexts.Add(sCurLine)
                        ' oTexts(0) is always the first line read, so the first line never passes
                        ' this test. Any later line equal to it, compared without case under
                        ' Option Compare Text, is also skipped as a header.
                        If sCurLine <> oTexts(0) Then
                            ' A row needs at least 41 tab-separated fields (indexes 0 to 40).
                            ' Fewer fields throw an IndexOutOfRangeException that aborts the whole
                            ' import, and extra fields are ignored.
                            sRecord = Split(sCurLine, sSeparator)

                            ' The folder is looked up again for each row and is always the main
                            ' contacts folder reported by oFolders.
                            udtContact.FolderID = oFolders.GetMainFolderID(CFolder.FolderType.FT_CONTACTS)
                            ' Column 0 holds a category name, which is turned into an ID through
                            ' GetCategoryIDByName.
                            udtContact.CategoryID = Me.GetCategoryIDByName(CType(sRecord(0), String))
                            udtContact.LastName = CType(sRecord(1), String)
                            udtContact.FirstName = CType(sRecord(2), String)
                            udtContact.MI = CType(sRecord(3), String)
                            udtContact.Suffix = CType(sRecord(4), String)
                            udtContact.Dear = CType(sRecord(5), String)
                            ' "0000-00-00" stands for no date and becomes DateTime.FromOADate(0),
                            ' the OLE Automation base value. Any other value must be
                            ' year-month-day joined by "-". A value with fewer than three parts, a
                            ' non-numeric part or an impossible day throws and aborts the import.
                            If CType(sRecord(6), String) = "0000-00-00" Then
                                udtContact.BirthDate = DateTime.FromOADate(0)
                            Else
                                Dim sTmp As String() = Split(CType(sRecord(6), String), "-")
                                udtContact.BirthDate = New DateTime(CType(sTmp(0), Integer), CType(sTmp(1), Integer), CType(sTmp(2), Integer))
                            End If
                            udtContact.Address = CType(sRecord(7), String)
                            udtContact.City = CType(sRecord(8), String)
                            udtContact.Region = CType(sRecord(9), String)
                            udtContact.State = CType(sRecord(10), String)
                            udtContact.PostalCode = CType(sRecord(11), String)
                            udtContact.Country = CType(sRecord(12), String)
                            udtContact.Phone = CType(sRecord(13), String)
                            udtContact.MobilePhone = CType(sRecord(14), String)
                            udtContact.Email = CType(sRecord(15), String)
                            udtContact.URL = CType(sRecord(16), String)
                            udtContact.Company = CType(sRecord(17), String)
                            udtContact.WorkDepartment = CType(sRecord(18), String)
                            udtContact.WorkOffice = CType(sRecord(19), String)
                            udtContact.JobTitle = CType(sRecord(20), String)
                            udtContact.Profession = CType(sRecord(21), String)
                            udtContact.AssistantName = CType(sRecord(22), String)
                            udtContact.WorkAddress = CType(sRecord(23), String)
                            udtContact.WorkCity = CType(sRecord(24), String)
                            udtContact.WorkRegion = CType(sRecord(25), String)
                            udtContact.WorkState = CType(sRecord(26), String)
                            udtContact.WorkPostalCode = CType(sRecord(27), String)
                            udtContact.WorkCountry = CType(sRecord(28), String)
                            udtContact.WorkPhone = CType(sRecord(29), String)
                            udtContact.WorkExtension = CType(sRecord(30), String)
                            udtContact.WorkEmail = CType(sRecord(31), String)
                            udtContact.WorkFax = CType(sRecord(32), String)
                            udtContact.WorkURL = CType(sRecord(33), String)
                            ' Same no-date and year-month-day rule as the birth date column.
                            If CType(sRecord(34), String) = "0000-00-00" Then
                                udtContact.LastmeetingDate = DateTime.FromOADate(0)
                            Else
                                Dim sTmp As String() = Split(CType(sRecord(34), String), "-")
                                udtContact.LastmeetingDate = New DateTime(CType(sTmp(0), Integer), CType(sTmp(1), Integer), CType(sTmp(2), Integer))
                            End If
                            udtContact.ReferredBy = CType(sRecord(35), String)
                            udtContact.Notes = CType(sRecord(36), String)
                            ' Same no-date and year-month-day rule as the birth date column.
                            If CType(sRecord(37), String) = "0000-00-00" Then
                                udtContact.Anniversary = DateTime.FromOADate(0)
                            Else
                                Dim sTmp As String() = Split(CType(sRecord(37), String), "-")
                                udtContact.Anniversary = New DateTime(CType(sTmp(0), Integer), CType(sTmp(1), Integer), CType(sTmp(2), Integer))
                            End If
                            udtContact.CustomField1 = CType(sRecord(38), String)
                            udtContact.CustomField2 = CType(sRecord(39), String)
                            ' Same no-date and year-month-day rule as the birth date column.
                            If CType(sRecord(40), String) = "0000-00-00" Then
                                udtContact.DateLastUpdate = DateTime.FromOADate(0)
                            Else
                                Dim sTmp As String() = Split(CType(sRecord(40), String), "-")
                                udtContact.DateLastUpdate = New DateTime(CType(sTmp(0), Integer), CType(sTmp(1), Integer), CType(sTmp(2), Integer))
                            End If

                            ' A False result only counts as an error and the loop moves on to the
                            ' next line, whereas an exception from AddContacts stops the import.
                            If Not oContacts.AddContacts(udtContact) Then
                                nErrors += 1
                            Else
                                nSuccess += 1
                            End If
                        Else
                            'this is the header
                        End If
                    End If
                Loop Until sCurLine Is Nothing
                objReader.Close()

                Return True
            End If
        Catch ex As System.Exception
            ' The Throw that follows means callers get an exception rather than this False. Only
            ' the original message survives, under a prefix naming the class and method.
            ImportContactsFromText = False
            Throw New Exception("CAMFIO ImportContactsFromText: " & ex.Message)
        Finally
            ' Finally also runs after Return True and before the wrapped exception propagates, so
            ' the counts are always shown. After a failure they cover only the rows handled before
            ' it.
            sRet = "Successfully imported " + CType(nSuccess, String) + " items. Errors on importing " + CType(nErrors, String) + " items."
            MsgBox(sRet, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

    ''' <summary>
    ''' Finds the default Outlook contacts folder and delegates the copying to
    ''' ImportContactsFromOutlookFolder, passing the folder and mode through unchanged.
    ''' </summary>
    Private Function ImportContactsFromOutlook(ByRef BRITEREXFolder As IxlaVik.BRITEREXComponents.CFolder, ByVal udtMode As IMPORTEXPORT_OUTLOOK_MODE) As Boolean
        Dim udtContact As New IxlaVik.BRITEREXComponents.CContact
        Dim objFolder
        Dim objOutlook
        Dim objNamespace

        Try
            ' Late-bound COM creation throws if Outlook cannot be started, and that error is
            ' wrapped below.
            objOutlook = CreateObject("Outlook.Application")
            objNamespace = objOutlook.GetNamespace("MAPI")
            objFolder = objNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)

            ImportContactsFromOutlook = ImportContactsFromOutlookFolder(BRITEREXFolder, objFolder, udtMode)
            ' This Return replaces the value assigned from ImportContactsFromOutlookFolder, so
            ' normal completion yields True whatever that call returned.
            Return True

        Catch ex As System.Exception
            ImportContactsFromOutlook = False
            Throw New Exception("CAMFIO ImportContactsFromOutlook: " & ex.Message)
        Finally
            ' Clears this method's references to the Outlook COM objects on every path, including
            ' after an exception.
            objFolder = Nothing
            objNamespace = Nothing
            objOutlook = Nothing
        End Try
    End Function

End Class
