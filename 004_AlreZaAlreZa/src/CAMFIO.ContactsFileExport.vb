' Writes a contact collection to a file in one of three layouts: comma-separated values through
' the Visual Basic file-number functions, or an HTML table or tab-separated text through a
' StreamWriter. Each function writes the same 41 columns in the same order: a header first, then
' one row per CContact taken by For Each over the CContacts collection, with the category ID
' turned into a name through GetCategoryNameByID. The HTML and text exports treat a date equal to
' Date.FromOADate(0) as unset, while the CSV export writes every date the same way. Each function
' overwrites an existing file, counts rows as it goes, returns True on success, rethrows any
' failure with its own name in the message, and shows a message box with the row count on both
' outcomes.
Option Compare Text

Imports System.IO
Imports IxlaVik.BRITEREXComponents
Imports System.Runtime.InteropServices


Partial Public Class CAMFIO


    '///////////////////////////////////////////////////////////
    Private Function ExportContacts2CSV(ByRef oContacts As CContacts, ByRef FileName As String) As Boolean
        ' Used only to create or empty the target file; the rows themselves are written through
        ' the file-number functions below.
        Dim sw As StreamWriter
        Dim oContact As CContact
        ' File number from FreeFile, which ties FileOpen, WriteLine and FileClose to the same open
        ' file.
        Dim FileNum As Short
        Dim Msg As String = ""
        ' Rows written so far. The Finally block reads it, so after a failure it reports how many
        ' rows were written before the error.
        Dim nCout As Integer = 0
        Dim i As Integer = 0

        Try
            ' New StreamWriter on an existing path overwrites it, and CreateText makes a new file,
            ' so either way the file starts empty.
            If System.IO.File.Exists(FileName) Then
                sw = New StreamWriter(FileName)
            Else
                sw = System.IO.File.CreateText(FileName)
            End If
            ' Closed at once so this writer does not hold the file open when FileOpen opens the
            ' same path below.
            sw.Close()

            FileNum = FreeFile()
            ' OpenMode.Output opens the file for sequential writing from the start, under the
            ' number FreeFile handed out.
            FileOpen(FileNum, FileName, OpenMode.Output)
            Dim Line As String = ""
            ' WriteLine separates its arguments with commas, wraps each string in double quotes
            ' and ends the line, which is what gives the output its CSV form. The order of these
            ' names must match the data row written for each contact.
            WriteLine(FileNum, _
                "Category", _
                "Last Name", _
                "First Name", _
                "MI", _
                "Suffix", _
                "Dear", _
                "Birth Date", _
                "Address", _
                "City", _
                "Region", _
                "State", _
                "Postal Code", _
                "Country", _
                "Phone", _
                "Mobile Phone", _
                "Email", _
                "URL", _
                "Company", _
                "Work Department", _
                "Work Office", _
                "Job Title", _
                "Profession", _
                "Assistant Name", _
                "Work Address", _
                "Work City", _
                "Work Region", _
                "Work State", _
                "Work Postal Code", _
                "Work Country", _
                "Work Phone", _
                "Work Extension", _
                "Work Email", _
                "Work Fax", _
                "Work URL", _
                "Last Meeting Date", _
                "Referred By", _
                "Notes", _
                "Anniversary", _
                "Custom Field 1", _
                "Custom Field 2", _
                "Date Last Update")

            Dim sBirth As String
            Dim sLastMeet As String
            Dim sAnniv As String
            Dim sDateLastUpD As String
            For Each oContact In oContacts
                ' Reused for each of the four dates as Year, dash, Month, dash, Day. The integers
                ' become strings without zero padding, so year 2004, month 3, day 7 gives
                ' 2004-3-7. No check against Date.FromOADate(0) is made here, so that value is
                ' written like any other date.
                Dim sDate(4) As String
                sDate(0) = oContact.BirthDate.Year
                sDate(1) = "-"
                sDate(2) = oContact.BirthDate.Month
                sDate(3) = "-"
                sDate(4) = oContact.BirthDate.Day
                sBirth = sDate(0) & sDate(1) & sDate(2) & sDate(3) & sDate(4)

                sDate(0) = oContact.LastmeetingDate.Year
                sDate(1) = "-"
                sDate(2) = oContact.LastmeetingDate.Month
                sDate(3) = "-"
                sDate(4) = oContact.LastmeetingDate.Day
                sLastMeet = sDate(0) & sDate(1) & sDate(2) & sDate(3) & sDate(4)

                sDate(0) = oContact.Anniversary.Year
                sDate(1) = "-"
                sDate(2) = oContact.Anniversary.Month
                sDate(3) = "-"
                sDate(4) = oContact.Anniversary.Day
                sAnniv = sDate(0) & sDate(1) & sDate(2) & sDate(3) & sDate(4)

                sDate(0) = oContact.DateLastUpdate.Year
                sDate(1) = "-"
                sDate(2) = oContact.DateLastUpdate.Month
                sDate(3) = "-"
                sDate(4) = oContact.DateLastUpdate.Day
                sDateLastUpD = sDate(0) & sDate(1) & sDate(2) & sDate(3) & sDate(4)

                ' The fields follow the header order exactly. The category goes out as the name
                ' from GetCategoryNameByID, not as the numeric CategoryID.
                WriteLine(FileNum, _
                    GetCategoryNameByID(oContact.CategoryID), _
                    oContact.LastName, _
                    oContact.FirstName, _
                    oContact.MI, _
                    oContact.Suffix, _
                    oContact.Dear, _
                    sBirth, _
                    oContact.Address, _
                    oContact.City, _
                    oContact.Region, _
                    oContact.State, _
                    oContact.PostalCode, _
                    oContact.Country, _
                    oContact.Phone, _
                    oContact.MobilePhone, _
                    oContact.Email, _
                    oContact.URL, _
                    oContact.Company, _
                    oContact.WorkDepartment, _
                    oContact.WorkOffice, _
                    oContact.JobTitle, _
                    oContact.Profession, _
                    oContact.AssistantName, _
                    oContact.WorkAddress, _
                    oContact.WorkCity, _
                    oContact.WorkRegion, _
                    oContact.WorkState, _
                    oContact.WorkPostalCode, _
                    oContact.WorkCountry, _
                    oContact.WorkPhone, _
                    oContact.WorkExtension, _
                    oContact.WorkEmail, _
                    oContact.WorkFax, _
                    oContact.WorkURL, _
                    sLastMeet, _
                    oContact.ReferredBy, _
                    oContact.Notes, _
                    sAnniv, _
                    oContact.CustomField1, _
                    oContact.CustomField2, _
                    sDateLastUpD)

                'Increment count variable
                nCout = nCout + 1
            Next
            ' Closing releases the file number so FreeFile can hand it out again.
            FileClose(FileNum)


            ' The result is set before Exit Function. The Finally block still runs and shows the
            ' message before True reaches the caller.
            ExportContacts2CSV = True
            Exit Function
        Catch exp As Exception
            ExportContacts2CSV = False
            ' Rethrown as a plain Exception whose message starts with the class and method name;
            ' only the original message text is carried over.
            Throw New Exception("CAMFIO ExportContacts2CSV: " & exp.Message)
        Finally
            ' Finally runs on success and on failure, so this box appears in both cases. On
            ' failure it appears before the rethrown exception reaches the caller.
            Msg = "Successfully exported " & CStr(nCout) & " items."
            MsgBox(Msg, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

    '///////////////////////////////////////////////////////////
    Private Function ExportContacts2HTML(ByRef oContacts As CContacts, ByRef FileName As String) As Boolean
        ' Holds the open file for the whole export and is closed in Finally. It stays Nothing if
        ' opening the file fails.
        Dim sw As StreamWriter
        Dim oContact As CContact
        Dim Msg As String = ""
        Dim nCout As Integer = 0
        Dim i As Integer = 0

        Try

            ' As in the CSV export, an existing file is overwritten and a missing one is created,
            ' so the page always starts from an empty file.
            If System.IO.File.Exists(FileName) Then
                sw = New StreamWriter(FileName)
            Else
                sw = System.IO.File.CreateText(FileName)
            End If

            ' The fixed header text is written without encoding. The header cells below must stay
            ' in the same order as the data cells written for each contact.
            sw.WriteLine("<html>")
            sw.WriteLine("<head><title>Contacts</title></head>")
            sw.WriteLine("<body>Contacts")
            sw.WriteLine("<table width=100%" & " border=1>")
            sw.Write("<tr><td>Category</td>")
            sw.Write("<td>Last Name</td>")
            sw.Write("<td>First Name</td>")
            sw.Write("<td>MI</td>")
            sw.Write("<td>Suffix</td>")
            sw.Write("<td>Dear</td>")
            sw.Write("<td>Birth Date</td>")
            sw.Write("<td>Address</td>")
            sw.Write("<td>City</td>")
            sw.Write("<td>Region</td>")
            sw.Write("<td>State</td>")
            sw.Write("<td>Postal Code</td>")
            sw.Write("<td>Country</td>")
            sw.Write("<td>Phone</td>")
            sw.Write("<td>Mobile Phone</td>")
            sw.Write("<td>Email</td>")
            sw.Write("<td>URL</td>")
            sw.Write("<td>Company</td>")
            sw.Write("<td>Work Department</td>")
            sw.Write("<td>Work Office</td>")
            sw.Write("<td>Job Title</td>")
            sw.Write("<td>Profession</td>")
            sw.Write("<td>Assistant Name</td>")
            sw.Write("<td>Work Address</td>")
            sw.Write("<td>Work City</td>")
            sw.Write("<td>Work Region</td>")
            sw.Write("<td>Work State</td>")
            sw.Write("<td>Work Postal Code</td>")
            sw.Write("<td>Work Country</td>")
            sw.Write("<td>Work Phone</td>")
            sw.Write("<td>Work Extension</td>")
            sw.Write("<td>Work Email</td>")
            sw.Write("<td>Work Fax</td>")
            sw.Write("<td>Work URL</td>")
            sw.Write("<td>Last Meeting Date</td>")
            sw.Write("<td>Referred By</td>")
            sw.Write("<td>Notes</td>")
            sw.Write("<td>Anniversary</td>")
            sw.Write("<td>Custom Field 1</td>")
            sw.Write("<td>Custom Field 2</td>")
            sw.Write("<td>Date Last Update</td>")

            ' Only the header row and the closing tags use WriteLine. Each data row ends with
            ' Write, so all data rows follow one another on a single line of the file, which does
            ' not change how the table renders.
            sw.WriteLine("</tr>")
            For Each oContact In oContacts
                With oContact
                    sw.Write("<tr>")
                    ' Every text field goes through WebUtility.HtmlEncode, so characters such as <
                    ' and & in contact data show as text instead of being read as markup.
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(GetCategoryNameByID(.CategoryID)) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.LastName) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.FirstName) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.MI) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.Suffix) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.Dear) & "</td>")
                    ' A date equal to Date.FromOADate(0) is taken as unset and gives an empty
                    ' cell. Other dates use MM/dd/yyyy, so year 2004, month 3, day 7 gives
                    ' 03/07/2004. IIf evaluates both branches, so Format runs either way.
                    sw.Write("<td>" & IIf(.BirthDate <> Date.FromOADate(0), Format(.BirthDate, "MM/dd/yyyy"), "") & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.Address) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.City) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.Region) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.State) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.PostalCode) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.Country) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.Phone) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.MobilePhone) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.Email) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.URL) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.Company) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.WorkDepartment) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.WorkOffice) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.JobTitle) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.Profession) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.AssistantName) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.WorkAddress) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.WorkCity) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.WorkRegion) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.WorkState) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.WorkPostalCode) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.WorkCountry) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.WorkPhone) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.WorkExtension) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.WorkEmail) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.WorkFax) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.WorkURL) & "</td>")
                    ' Same unset rule and MM/dd/yyyy format as the birth date.
                    sw.Write("<td>" & IIf(.LastmeetingDate <> Date.FromOADate(0), Format(.LastmeetingDate, "MM/dd/yyyy"), "") & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.ReferredBy) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.Notes) & "</td>")
                    ' Same unset rule and MM/dd/yyyy format as the birth date.
                    sw.Write("<td>" & IIf(.Anniversary <> Date.FromOADate(0), Format(.Anniversary, "MM/dd/yyyy"), "") & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.CustomField1) & "</td>")
                    sw.Write("<td>" & Net.WebUtility.HtmlEncode(.CustomField2) & "</td>")
                    ' Unlike the other three dates, this one uses the General Date named format,
                    ' which also shows the time when the value has one and follows the current
                    ' culture settings.
                    sw.Write("<td>" & IIf(.DateLastUpdate <> Date.FromOADate(0), Format(.DateLastUpdate, "General Date"), "") & "</td>")
                    sw.Write("</tr>")
                    'Increment count variable
                    nCout = nCout + 1
                End With
            Next
            sw.WriteLine("</table>")
            sw.WriteLine("</body>")
            ' Written with Write, so the file ends right after the closing tag with no trailing
            ' line break.
            sw.Write("</html>")
            ExportContacts2HTML = True
            Exit Function
        Catch exp As Exception
            ExportContacts2HTML = False
            ' Rethrown with the class and method name put in front of the original message text.
            Throw New Exception("CAMFIO ExportContacts2HTML: " & exp.Message)
        Finally
            ' The Nothing check covers a failure while opening the file, when sw was never
            ' assigned. Closing flushes the buffered output, so the file is complete only after
            ' this runs.
            If Not sw Is Nothing Then
                sw.Close()
            End If
            ' Shown after both success and failure. The count covers only the rows written before
            ' any error.
            Msg = "Successfully exported " & CStr(nCout) & " items."
            MsgBox(Msg, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function


    '///////////////////////////////////////////////////////////
    Private Function ExportContacts2Text(ByRef oContacts As CContacts, ByRef FileName As String) As Boolean
        Dim sw As StreamWriter
        Dim oContact As CContact
        Dim Msg As String = ""
        Dim nCout As Integer = 0
        Dim i As Integer = 0

        Try

            If System.IO.File.Exists(FileName) Then
                sw = New StreamWriter(FileName)
            Else
                sw = System.IO.File.CreateText(FileName)
            End If

            ' Chr(9) is the tab character. The header and each data row join the 41 columns with
            ' tabs, and WriteLine ends each one with a line break. Any change to this header needs
            ' the matching change in the row below.
            sw.WriteLine("Category" & Chr(9) & _
                "Last Name" & Chr(9) & _
                "First Name" & Chr(9) & _
                "MI" & Chr(9) & _
                "Suffix" & Chr(9) & _
                "Dear" & Chr(9) & _
                "Birth Date" & Chr(9) & _
                "Address" & Chr(9) & _
                "City" & Chr(9) & _
                "Region" & Chr(9) & _
                "State" & Chr(9) & _
                "Postal Code" & Chr(9) & _
                "Country" & Chr(9) & _
                "Phone" & Chr(9) & _
                "Mobile Phone" & Chr(9) & _
                "Email" & Chr(9) & _
                "URL" & Chr(9) & _
                "Company" & Chr(9) & _
                "Work Department" & Chr(9) & _
                "Work Office" & Chr(9) & _
                "Job Title" & Chr(9) & _
                "Profession" & Chr(9) & _
                "Assistant Name" & Chr(9) & _
                "Work Address" & Chr(9) & _
                "Work City" & Chr(9) & _
                "Work Region" & Chr(9) & _
                "Work State" & Chr(9) & _
                "Work Postal Code" & Chr(9) & _
                "Work Country" & Chr(9) & _
                "Work Phone" & Chr(9) & _
                "Work Extension" & Chr(9) & _
                "Work Email" & Chr(9) & _
                "Work Fax" & Chr(9) & _
                "Work URL" & Chr(9) & _
                "Last Meeting Date" & Chr(9) & _
                "Referred By" & Chr(9) & _
                "Notes" & Chr(9) & _
                "Anniversary" & Chr(9) & _
                "Custom Field 1" & Chr(9) & _
                "Custom Field 2" & Chr(9) & _
                "Date Last Update")

            For Each oContact In oContacts
                Dim sBirth As String
                ' A date equal to Date.FromOADate(0) is treated as unset and written as the fixed
                ' placeholder 0000-00-00. Any other date gets the unpadded Year-Month-Day form
                ' used by the CSV export, for example 2004-3-7.
                If oContact.BirthDate <> Date.FromOADate(0) Then
                    ' Each branch declares its own sDate array, scoped to that If block, so the
                    ' four date blocks do not share it.
                    Dim sDate(4) As String
                    sDate(0) = oContact.BirthDate.Year
                    sDate(1) = "-"
                    sDate(2) = oContact.BirthDate.Month
                    sDate(3) = "-"
                    sDate(4) = oContact.BirthDate.Day
                    sBirth = sDate(0) & sDate(1) & sDate(2) & sDate(3) & sDate(4)
                Else
                    sBirth = "0000-00-00"
                End If

                Dim sLastMeet As String
                ' Same unset rule and placeholder as the birth date.
                If oContact.LastmeetingDate <> Date.FromOADate(0) Then
                    Dim sDate(4) As String
                    sDate(0) = oContact.LastmeetingDate.Year
                    sDate(1) = "-"
                    sDate(2) = oContact.LastmeetingDate.Month
                    sDate(3) = "-"
                    sDate(4) = oContact.LastmeetingDate.Day
                    sLastMeet = sDate(0) & sDate(1) & sDate(2) & sDate(3) & sDate(4)
                Else
                    sLastMeet = "0000-00-00"
                End If

                Dim sAnniv As String
                ' Same unset rule and placeholder as the birth date.
                If oContact.Anniversary <> Date.FromOADate(0) Then
                    Dim sDate(4) As String
                    sDate(0) = oContact.Anniversary.Year
                    sDate(1) = "-"
                    sDate(2) = oContact.Anniversary.Month
                    sDate(3) = "-"
                    sDate(4) = oContact.Anniversary.Day
                    sAnniv = sDate(0) & sDate(1) & sDate(2) & sDate(3) & sDate(4)
                Else
                    sAnniv = "0000-00-00"
                End If

                Dim sDateLastUpD As String
                ' Same unset rule and placeholder. Only the date part is written; any time of day
                ' is dropped.
                If oContact.DateLastUpdate <> Date.FromOADate(0) Then
                    Dim sDate(4) As String
                    sDate(0) = oContact.DateLastUpdate.Year
                    sDate(1) = "-"
                    sDate(2) = oContact.DateLastUpdate.Month
                    sDate(3) = "-"
                    sDate(4) = oContact.DateLastUpdate.Day
                    sDateLastUpD = sDate(0) & sDate(1) & sDate(2) & sDate(3) & sDate(4)
                Else
                    sDateLastUpD = "0000-00-00"
                End If

                With oContact
                    ' Unlike the CSV export, values are joined as they stand, with no quotes
                    ' around them. The category is written by name through GetCategoryNameByID, in
                    ' the same column order as the header.
                    sw.WriteLine(GetCategoryNameByID(.CategoryID) & Chr(9) & _
                        .LastName & Chr(9) & _
                        .FirstName & Chr(9) & _
                        .MI & Chr(9) & _
                        .Suffix & Chr(9) & _
                        .Dear & Chr(9) & _
                        sBirth & Chr(9) & _
                        .Address & Chr(9) & _
                        .City & Chr(9) & _
                        .Region & Chr(9) & _
                        .State & Chr(9) & _
                        .PostalCode & Chr(9) & _
                        .Country & Chr(9) & _
                        .Phone & Chr(9) & _
                        .MobilePhone & Chr(9) & _
                        .Email & Chr(9) & _
                        .URL & Chr(9) & _
                        .Company & Chr(9) & _
                        .WorkDepartment & Chr(9) & _
                        .WorkOffice & Chr(9) & _
                        .JobTitle & Chr(9) & _
                        .Profession & Chr(9) & _
                        .AssistantName & Chr(9) & _
                        .WorkAddress & Chr(9) & _
                        .WorkCity & Chr(9) & _
                        .WorkRegion & Chr(9) & _
                        .WorkState & Chr(9) & _
                        .WorkPostalCode & Chr(9) & _
                        .WorkCountry & Chr(9) & _
                        .WorkPhone & Chr(9) & _
                        .WorkExtension & Chr(9) & _
                        .WorkEmail & Chr(9) & _
                        .WorkFax & Chr(9) & _
                        .WorkURL & Chr(9) & _
                        sLastMeet & Chr(9) & _
                        .ReferredBy & Chr(9) & _
                        .Notes & Chr(9) & _
                        sAnniv & Chr(9) & _
                        .CustomField1 & Chr(9) & _
                        .CustomField2 & Chr(9) & _
                        sDateLastUpD)
                    'Increment count variable
                    nCout = nCout + 1
                End With
            Next

            ' The result is set before Exit Function, and the Finally block still closes the
            ' writer and shows the count before True is returned.
            ExportContacts2Text = True
            Exit Function
        Catch exp As Exception
            ExportContacts2Text = False
            ' Rethrown as a plain Exception with the class and method name in front of the
            ' original message.
            Throw New Exception("CAMFIO ExportContacts2Text: " & exp.Message)
        Finally
            If Not sw Is Nothing Then
                ' Close flushes the StreamWriter buffer; until it runs, the file may hold only
                ' part of the output.
                sw.Close()
            End If
            ' Reached on both success and failure, so the count shows how many contacts were
            ' written before any error.
            Msg = "Successfully exported " & CStr(nCout) & " items."
            MsgBox(Msg, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

End Class
