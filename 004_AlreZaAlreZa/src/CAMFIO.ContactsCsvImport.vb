Option Compare Text

Imports System.IO

Partial Public Class CAMFIO


#Region "Other Functions"

    'This method import BRITEREX contacts from file .csv in folder
    Private Function ImportContactsFromCSV(ByRef BRITEREXFolder As IxlaVik.BRITEREXComponents.CFolder, ByRef FileName As String) As Boolean
        ' One contact object is reused for every row. Each row sets all of the fields listed
        ' below.
        Dim BRITEREXContact As New IxlaVik.BRITEREXComponents.CContact   'define CContact object
        Dim BRITEREXContacts As New IxlaVik.BRITEREXComponents.CContacts(m_Session)  'define CContacts object
        Dim BRITEREXMainFolder As New IxlaVik.BRITEREXComponents.CFolder 'define CFolder object
        Dim BRITEREXFolders As New IxlaVik.BRITEREXComponents.CFolders(m_Session) 'define CFolders object
        Dim NumImportedContact As Integer
        Dim NumErrorContact As Integer
        Dim strMessage As String


        strMessage = ""
        NumImportedContact = 0
        NumErrorContact = 0

        Try
            Dim objIStream As StreamReader
            Dim objLineArr As ArrayList
            Dim strLine As String
            Dim strTemp As String
            Dim strRecords As String
            Dim arrRecords As ArrayList
            Dim intIndex0 As Long
            Dim intIndex1 As Long
            Dim intIndex2 As Long
            Dim DateParts As Object
            Dim i As Long
            Dim j As Long
            Dim StrChar As String


            ' A missing file returns False without throwing.
            If File.Exists(FileName) = True Then
                objIStream = File.OpenText(FileName)
                objLineArr = New ArrayList
                ' The field separator used inside the quote-comma-quote pattern.
                strTemp = ","
                Do
                    strLine = objIStream.ReadLine
                    ' A quoted field may hold line breaks: while its quotes do not pair up, the
                    ' record goes on in the next line.
                    Do While (Len(strLine) - Len(Replace(strLine, """", ""))) Mod 2 = 1 And Not objIStream.EndOfStream
                        strLine = strLine & vbCrLf & objIStream.ReadLine
                    Loop
                    ' An empty line compares equal to Nothing, so a blank line is not stored. Only
                    ' the end of the file, where ReadLine returns Nothing, ends the loop below.
                    If strLine <> Nothing Then
                        objLineArr.Add(strLine)
                        ' The first line read is taken as the header. With Option Compare Text,
                        ' any later line whose text matches it, ignoring case, is skipped too.
                        If strLine = objLineArr(0) Then
                            'Contact header
                        Else
                            intIndex0 = 1
                            strRecords = strLine
                            arrRecords = New ArrayList

                            intIndex1 = intIndex0
                            ' Splitting only happens on quote-comma-quote, so every field is
                            ' expected to be enclosed in double quotes.
                            intIndex2 = InStr(CInt(intIndex1), strRecords, """" & strTemp & """")

                            Do While ((intIndex2 > 0) And (intIndex2 <= strRecords.Length))

                                ' Count the quotes that end just before the comma, back to the
                                ' field's opening quote at intIndex0, which is not counted, so an
                                ' empty field "" closes at once. An even count means the last quote
                                ' is escaped (doubled), so this "," is field text, not a separator.
                                ' Example: in "a""","b" the match at 5 has
                                ' quotes at 5, 4 and 3, so i = 3 (odd) and the field is split
                                ' there.
                                i = 1
                                j = intIndex2 - 1
                                StrChar = Mid(strRecords, CInt(j), 1)
                                Do While (j > intIndex0 And StrChar = """")
                                    i = i + 1
                                    j = j - 1
                                    StrChar = Mid(strRecords, CInt(j), 1)
                                Loop
                                If (i Mod 2 = 0) Then
                                    intIndex1 = intIndex2 + 1
                                Else
                                    ' The field is the text between its opening quote at intIndex0
                                    ' and its closing quote just before intIndex2. intIndex1 then
                                    ' jumps over the comma to the next field's opening quote. With
                                    ' "a""","b" this gives a"" for the first field.
                                    arrRecords.Add(Mid(strRecords, CInt(intIndex0 + 1), CInt(intIndex2 - intIndex0 - 1))) 'By pass double quote
                                    intIndex1 = intIndex2 + 2
                                    intIndex0 = intIndex1
                                End If

                                intIndex2 = InStr(CInt(intIndex1), strRecords, """" & strTemp & """")
                            Loop
                            ' The last field has no separator after it. The length asked for runs
                            ' past the end, so Mid returns the rest of the line, including its
                            ' closing quote. That quote is removed later when field 40 has its
                            ' quotes stripped.
                            arrRecords.Add(Mid(strRecords, CInt(intIndex0 + 1), strRecords.Length - 2))
                            '0.Category Name
                            arrRecords(0) = Replace(arrRecords(0), """""", "@#")
                            arrRecords(0) = Replace(arrRecords(0), """", "")
                            arrRecords(0) = Replace(arrRecords(0), "@#", """")
                            BRITEREXContact.CategoryID = GetCategoryIDByName(arrRecords(0))
                            '1.LastName
                            BRITEREXContact.LastName = arrRecords(1)
                            '2.FirstName
                            BRITEREXContact.FirstName = arrRecords(2)
                            '3.MI
                            BRITEREXContact.MI = arrRecords(3)
                            '4.Suffix
                            BRITEREXContact.Suffix = arrRecords(4)
                            '5.Dear
                            BRITEREXContact.Dear = arrRecords(5)
                            '6.BirthDate
                            arrRecords(6) = Replace(arrRecords(6), """", "")
                            ' An empty or all-zero date means no date and is read as 1899-12-30,
                            ' the OLE Automation zero date, as the export writes it. Any other
                            ' date must be year-month-day joined by hyphens. A missing or bad
                            ' part throws here, which stops the whole import in the Catch rather
                            ' than skipping this row.
                            If arrRecords(6) = "" Or arrRecords(6) = "0000-00-00" Then arrRecords(6) = "1899-12-30"
                            DateParts = Split(arrRecords(6), "-")
                            BRITEREXContact.BirthDate = New Date(DateParts(0), DateParts(1), DateParts(2))
                            '7.Personal Address
                            arrRecords(7) = Replace(arrRecords(7), """""", "@#")
                            arrRecords(7) = Replace(arrRecords(7), """", "")
                            arrRecords(7) = Replace(arrRecords(7), "@#", """")
                            BRITEREXContact.Address = arrRecords(7)
                            '8.Personal City
                            BRITEREXContact.City = arrRecords(8)
                            '9.Personal Region
                            BRITEREXContact.Region = arrRecords(9)
                            '10.Personal State
                            BRITEREXContact.State = arrRecords(10)
                            '11.Personal PostalCode
                            BRITEREXContact.PostalCode = arrRecords(11)
                            '12.Personal Country
                            BRITEREXContact.Country = arrRecords(12)
                            '13.Personal Phone
                            BRITEREXContact.Phone = arrRecords(13)
                            '14.Personal MobilePhone
                            BRITEREXContact.MobilePhone = arrRecords(14)
                            '15.Personal Email
                            BRITEREXContact.Email = arrRecords(15)
                            '16.Personal URL
                            BRITEREXContact.URL = arrRecords(16)
                            '17.Company
                            arrRecords(17) = Replace(arrRecords(17), """""", "@#")
                            arrRecords(17) = Replace(arrRecords(17), """", "")
                            arrRecords(17) = Replace(arrRecords(17), "@#", """")
                            BRITEREXContact.Company = arrRecords(17)
                            '18.Work Department
                            arrRecords(18) = Replace(arrRecords(18), """""", "@#")
                            arrRecords(18) = Replace(arrRecords(18), """", "")
                            arrRecords(18) = Replace(arrRecords(18), "@#", """")
                            BRITEREXContact.WorkDepartment = arrRecords(18)
                            '19.Work Office
                            arrRecords(19) = Replace(arrRecords(19), """""", "@#")
                            arrRecords(19) = Replace(arrRecords(19), """", "")
                            arrRecords(19) = Replace(arrRecords(19), "@#", """")
                            BRITEREXContact.WorkOffice = arrRecords(19)
                            '20.Work JobTitle
                            BRITEREXContact.JobTitle = arrRecords(20)
                            '21.Work Profession
                            BRITEREXContact.Profession = arrRecords(21)
                            '22.Work AssistantName
                            BRITEREXContact.AssistantName = arrRecords(22)
                            '23.Work Address
                            arrRecords(23) = Replace(arrRecords(23), """""", "@#")
                            arrRecords(23) = Replace(arrRecords(23), """", "")
                            arrRecords(23) = Replace(arrRecords(23), "@#", """")
                            BRITEREXContact.WorkAddress = arrRecords(23)
                            '24.Work City
                            BRITEREXContact.WorkCity = arrRecords(24)
                            '25.Work Region
                            BRITEREXContact.WorkRegion = arrRecords(25)
                            '26.Work State
                            BRITEREXContact.WorkState = arrRecords(26)
                            '27.Work PostalCode
                            BRITEREXContact.WorkPostalCode = arrRecords(27)
                            '28.Work Country
                            BRITEREXContact.WorkCountry = arrRecords(28)
                            '29.Work Phone
                            BRITEREXContact.WorkPhone = arrRecords(29)
                            '30.Work Phone Extension
                            arrRecords(30) = Replace(arrRecords(30), """""", "@#")
                            arrRecords(30) = Replace(arrRecords(30), """", "")
                            arrRecords(30) = Replace(arrRecords(30), "@#", """")
                            BRITEREXContact.WorkExtension = arrRecords(30)
                            '31.Work Email
                            BRITEREXContact.WorkEmail = arrRecords(31)
                            '32.Work Fax
                            BRITEREXContact.WorkFax = arrRecords(32)
                            '33.Work URL
                            BRITEREXContact.WorkURL = arrRecords(33)
                            '34.LastMeetingDate
                            arrRecords(34) = Replace(arrRecords(34), """", "")
                            If arrRecords(34) = "" Or arrRecords(34) = "0000-00-00" Then arrRecords(34) = "1899-12-30"
                            DateParts = Split(arrRecords(34), "-")
                            BRITEREXContact.LastmeetingDate = New Date(DateParts(0), DateParts(1), DateParts(2))
                            '35.Referred By
                            BRITEREXContact.ReferredBy = arrRecords(35)
                            '36.Notes
                            arrRecords(36) = Replace(arrRecords(36), """""", "@#")
                            arrRecords(36) = Replace(arrRecords(36), """", "")
                            arrRecords(36) = Replace(arrRecords(36), "@#", """")
                            BRITEREXContact.Notes = arrRecords(36)
                            '37.Anniversary 
                            arrRecords(37) = Replace(arrRecords(37), """", "")
                            If arrRecords(37) = "" Or arrRecords(37) = "0000-00-00" Then arrRecords(37) = "1899-12-30"
                            DateParts = Split(arrRecords(37), "-")
                            BRITEREXContact.Anniversary = New Date(DateParts(0), DateParts(1), DateParts(2))
                            '38.User Field 1
                            arrRecords(38) = Replace(arrRecords(38), """""", "@#")
                            arrRecords(38) = Replace(arrRecords(38), """", "")
                            arrRecords(38) = Replace(arrRecords(38), "@#", """")
                            BRITEREXContact.CustomField1 = arrRecords(38)
                            '39.User Field 2
                            arrRecords(39) = Replace(arrRecords(39), """""", "@#")
                            arrRecords(39) = Replace(arrRecords(39), """", "")
                            arrRecords(39) = Replace(arrRecords(39), "@#", """")
                            BRITEREXContact.CustomField2 = arrRecords(39)
                            '40.Date Modified
                            arrRecords(40) = Replace(arrRecords(40), """", "")
                            If arrRecords(40) = "" Or arrRecords(40) = "0000-00-00" Then arrRecords(40) = "1899-12-30"
                            DateParts = Split(arrRecords(40), "-")
                            'DateParts(0) = Year - DateParts(1) = Month - DateParts(2) = Day
                            BRITEREXContact.DateLastUpdate = New Date(DateParts(0), DateParts(1), DateParts(2))

                            ' Every imported contact is placed in the main folder, whatever folder
                            ' is passed in.
                            BRITEREXContact.FolderID = BRITEREXFolders.GetMainFolderID(IxlaVik.BRITEREXComponents.CFolder.FolderType.FT_CONTACTS)
                            If BRITEREXContacts.AddContacts(BRITEREXContact) <> True Then
                                NumErrorContact = NumErrorContact + 1
                            End If
                            ' This counts every data row reached, including rows already counted
                            ' in NumErrorContact.
                            NumImportedContact = NumImportedContact + 1
                        End If
                    End If
                Loop Until strLine Is Nothing
                objIStream.Close()
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ImportContactsFromCSV = False
            ' The original message is kept but wrapped, so the caller sees which routine failed.
            Throw New Exception("CAMFIO ImportContactsFromCSV: " & ex.Message)
        Finally
            ' This runs on success, on a missing file and on an exception. The counts show the
            ' rows handled before the stop, and stay zero if the file is absent.
            strMessage = "Successfully imported " & NumImportedContact & " items. Errors on importing " & NumErrorContact & " items."
            MsgBox(strMessage, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

#End Region

End Class
