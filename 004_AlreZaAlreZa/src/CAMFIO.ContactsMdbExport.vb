' Exports a contacts collection into a database file through OLE DB. It first copies the template
' file named by the class member FileSource over the target path. It then opens that file with the
' CAMFADO Connection and Command wrappers, drops any existing Contacts table, recreates it, and
' inserts one row per contact. A single Command object is reused for the drop, the create and
' every insert, so its text and parameters are reset before each use. Any failure is rethrown with
' a prefixed message, and in every case the Finally block closes the connection and shows a
' message box with the count of rows written.
Imports System.IO
Imports IxlaVik.BRITEREXComponents
Imports IxlaVik.BRITEREXComponents.CAMFADO


Partial Public Class CAMFIO

#Region " Private Methods "

#Region " MDB "
    ''' <summary>
    ''' Returns True once every contact has been inserted. When any step fails, the method throws
    ''' instead of returning, so a caller sees either True or an exception. Neither ByRef argument
    ''' is reassigned here.
    ''' </summary>
    Private Function ExportContacts2MDB(ByRef oContacts As CContacts, ByRef FileName As String) As Boolean
        Dim bNoError As Boolean
        Dim iContact As Integer
        Dim iProgress As Integer
        Dim xstr As String
        Dim SQLStatement As String
        Dim oConnection As IxlaVik.BRITEREXComponents.CAMFADO.Connection
        Dim oCommand As IxlaVik.BRITEREXComponents.CAMFADO.Command
        Dim oContact As IxlaVik.BRITEREXComponents.CContact
        Dim ConnectionString As String
        Dim xFile As String
        Dim xSourceFile As String

        ' Each column except the identity CNT_ID is NOT NULL, so every insert must supply a value
        ' for all 47 remaining columns. CNT_ID is left out of the INSERT, and the database numbers
        ' rows from 1.
        SQLStatement = "CREATE TABLE [Contacts]([CNT_ID] int IDENTITY(1,1) NOT NULL,[CNT_FolderID] int NOT NULL,[CNT_CategoryID] int NOT NULL"
        SQLStatement += ",[CNT_LastName] text NOT NULL,[CNT_FirstName] text NOT NULL,[CNT_MI] text NOT NULL,[CNT_Suffix] text NOT NULL"
        SQLStatement += ",[CNT_Dear] text NOT NULL,[CNT_Address] text NOT NULL,[CNT_City] text NOT NULL,[CNT_State] text NOT NULL"
        SQLStatement += ",[CNT_Country] text NOT NULL,[CNT_PostalCode] text NOT NULL,[CNT_Region] text NOT NULL,[CNT_Phone] text NOT NULL"
        SQLStatement += ",[CNT_MobilePhone] text NOT NULL,[CNT_Email] text NOT NULL,[CNT_URL] text NOT NULL,[CNT_JobTitle] text NOT NULL"
        SQLStatement += ",[CNT_BirthDate] datetime NOT NULL,[CNT_Anniversary] datetime NOT NULL,[CNT_Company] text NOT NULL,[CNT_WorkAddress] text NOT NULL"
        SQLStatement += ",[CNT_WorkCity] text NOT NULL,[CNT_WorkState] text NOT NULL,[CNT_WorkCountry] text NOT NULL,[CNT_WorkPostalCode] text NOT NULL"
        SQLStatement += ",[CNT_WorkRegion] text NOT NULL,[CNT_WorkPhone] text NOT NULL,[CNT_WorkExtension] text NOT NULL,[CNT_WorkFax] text NOT NULL"
        SQLStatement += ",[CNT_WorkEmail] text NOT NULL,[CNT_WorkURL] text NOT NULL,[CNT_WorkDepartment] text NOT NULL,[CNT_WorkOffice] text NOT NULL"
        SQLStatement += ",[CNT_Profession] text NOT NULL,[CNT_AssistantName] text NOT NULL,[CNT_LastMeetingDate] datetime NOT NULL,[CNT_ReferredBy] text NOT NULL"
        SQLStatement += ",[CNT_Notes] memo NOT NULL,[CNT_CustomField1] memo NOT NULL,[CNT_CustomField2] memo NOT NULL,[CNT_DateLastUpdate] datetime NOT NULL"
        SQLStatement += ",[CNT_DefaultPhone] number NOT NULL,[CNT_Image1] oleobject NOT NULL,[CNT_Image2] oleobject NOT NULL,[CNT_ContactListID] number NOT NULL"
        SQLStatement += ",[CNT_ColorCodingID] number NOT NULL)"
        ' FileSource is the template database that is copied onto the target. If it does not
        ' exist, File.Copy throws and the outer Catch reports the error.
        xSourceFile = FileSource
        xFile = FileName
        oCommand = New IxlaVik.BRITEREXComponents.CAMFADO.Command(IxlaVik.BRITEREXComponents.CAMFADO.ADOMODE.OleDb)
        xstr = ""
        iContact = 0
        iProgress = 0
        Try
            ' An existing target is truncated by opening a StreamWriter on it, and a missing one
            ' is created empty. File.Copy with overwrite True then replaces the contents either
            ' way.
            If File.Exists(xFile) Then
                Dim o As New StreamWriter(xFile)
                o.Close()
            Else
                Dim o As StreamWriter = File.CreateText(xFile)
                o.Close()
            End If
            File.Copy(xSourceFile, xFile, True)
            oConnection = New IxlaVik.BRITEREXComponents.CAMFADO.Connection(IxlaVik.BRITEREXComponents.CAMFADO.ADOMODE.OleDb, False)
            ConnectionString = ""
            ' The path is wrapped in double quotes inside the connection string, written as
            ' doubled quotes in the VB literal, so a path containing spaces stays one value.
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=""" & xFile & """"
            oConnection.InnerConnection.ConnectionString = ConnectionString
            oConnection.InnerConnection.Open()
            ' The drop runs in its own Try with an empty Catch. A template without a Contacts
            ' table makes the drop fail harmlessly, while an existing table is removed so the
            ' CREATE below does not collide with it.
            Try
                oCommand.CommandText = "Drop table Contacts"
                oCommand.Connection = oConnection.InnerConnection
                oCommand.ExecuteNonQuery()
            Catch oEx As Exception

            End Try
            ' The command is pointed at the open connection again before running the CREATE TABLE
            ' text built above.
            oCommand.CommandText = SQLStatement
            oCommand.Connection = oConnection.InnerConnection
            oCommand.ExecuteNonQuery()
            ' Rows are inserted one at a time with no transaction, so a failure part way leaves
            ' the rows already written in the file.
            For Each oContact In oContacts
                ' OLE DB binds the ? placeholders by position, not by name. The names given to
                ' Parameters.Add are labels only, and the order of the Add calls below must match
                ' this column list. Adding a column means changing the CREATE text, this list, the
                ' placeholder count and the Add sequence together.
                oCommand.CommandText = "INSERT INTO Contacts (CNT_FolderID,CNT_CategoryID,CNT_LastName,CNT_FirstName,CNT_MI,CNT_Suffix,CNT_Dear,CNT_Address,CNT_City,CNT_State,CNT_Country,CNT_PostalCode,CNT_Region,CNT_Phone,CNT_MobilePhone,CNT_Email,CNT_URL,CNT_JobTitle,CNT_BirthDate,CNT_Anniversary,CNT_Company,CNT_WorkAddress,CNT_WorkCity,CNT_WorkState,CNT_WorkCountry,CNT_WorkPostalCode,CNT_WorkRegion,CNT_WorkPhone,CNT_WorkExtension,CNT_WorkFax,CNT_WorkEmail,CNT_WorkURL,CNT_WorkDepartment,CNT_WorkOffice,CNT_Profession,CNT_AssistantName,CNT_LastMeetingDate,CNT_ReferredBy,CNT_Notes,CNT_CustomField1,CNT_CustomField2,CNT_DateLastUpdate,CNT_DefaultPhone,CNT_Image1,CNT_Image2,CNT_ContactListID,CNT_ColorCodingID) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                ' Clearing is required because the same command serves every contact. Without it,
                ' the second row would carry 94 parameters against 47 placeholders.
                oCommand.Parameters.Clear()
                ' The integer and number columns are bound with the BigInt type code, text columns
                ' with VarChar, memo columns with LongVarChar, and datetime columns with Date.
                oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oContact.FolderID
                oCommand.Parameters.Add("CategoryID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oContact.CategoryID
                oCommand.Parameters.Add("LastName", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.LastName
                oCommand.Parameters.Add("FirstName", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.FirstName
                oCommand.Parameters.Add("MI", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.MI
                oCommand.Parameters.Add("Suffix", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.Suffix
                oCommand.Parameters.Add("Dear", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.Dear
                oCommand.Parameters.Add("Address", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.Address
                oCommand.Parameters.Add("City", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.City
                oCommand.Parameters.Add("State", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.State
                oCommand.Parameters.Add("Country", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.Country
                oCommand.Parameters.Add("PostalCode", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.PostalCode
                oCommand.Parameters.Add("Region", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.Region
                oCommand.Parameters.Add("Phone", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.Phone
                oCommand.Parameters.Add("MobilePhone", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.MobilePhone
                oCommand.Parameters.Add("Email", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.Email
                oCommand.Parameters.Add("URL", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.URL
                oCommand.Parameters.Add("JobTitle", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.JobTitle
                oCommand.Parameters.Add("BirthDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oContact.BirthDate
                oCommand.Parameters.Add("Anniversary", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oContact.Anniversary
                oCommand.Parameters.Add("Company", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.Company
                oCommand.Parameters.Add("WorkAddress", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.WorkAddress
                oCommand.Parameters.Add("WorkCity", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.WorkCity
                oCommand.Parameters.Add("WorkState", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.WorkState
                oCommand.Parameters.Add("WorkCountry", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.WorkCountry
                oCommand.Parameters.Add("WorkPostalCode", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.WorkPostalCode
                oCommand.Parameters.Add("WorkRegion", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.WorkRegion
                oCommand.Parameters.Add("WorkPhone", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.WorkPhone
                oCommand.Parameters.Add("WorkExtension", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.WorkExtension
                oCommand.Parameters.Add("WorkFax", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.WorkFax
                oCommand.Parameters.Add("WorkEmail", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.WorkEmail
                oCommand.Parameters.Add("WorkURL", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.WorkURL
                oCommand.Parameters.Add("WorkDepartment", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.WorkDepartment
                oCommand.Parameters.Add("WorkOffice", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.WorkOffice
                oCommand.Parameters.Add("Profession", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.Profession
                oCommand.Parameters.Add("AssistantName", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.AssistantName
                oCommand.Parameters.Add("LastMeetingDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oContact.LastmeetingDate
                oCommand.Parameters.Add("ReferredBy", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oContact.ReferredBy
                ' Notes and both custom fields go into memo columns, so they use the long text
                ' type rather than VarChar.
                oCommand.Parameters.Add("Notes", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexLongVarChar)).Value = oContact.Notes
                oCommand.Parameters.Add("CustomField1", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexLongVarChar)).Value = oContact.CustomField1
                oCommand.Parameters.Add("CustomField2", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexLongVarChar)).Value = oContact.CustomField2
                ' DateLastUpdate is stamped with the time of export, not taken from the contact.
                ' Rows in one run can therefore differ by the time each insert took.
                oCommand.Parameters.Add("DateLastUpdate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = Now()
                oCommand.Parameters.Add("DefaultPhone", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oContact.DefaultPhoneNo
                ' A missing photo still needs a non-null value for the NOT NULL column, so an
                ' empty byte array is bound instead. A new MemoryStream has Length 0, CInt(0 - 1)
                ' gives -1, and New Byte(-1) {} is an array with no elements. The Read call then
                ' copies 0 bytes.
                If oContact.Photo1 Is Nothing Then
                    Dim oMemStream As New MemoryStream
                    Dim binaryImage1 As Byte() = New Byte(CInt(oMemStream.Length - 1)) {}
                    oMemStream.Read(binaryImage1, 0, binaryImage1.Length)
                    oCommand.Parameters.Add("Photo1", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexLongVarBinary)).Value = binaryImage1
                Else
                    oCommand.Parameters.Add("Photo1", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexLongVarBinary)).Value = oContact.Photo1
                End If
                ' Photo2 is handled the same way as Photo1: an empty array is bound when no image
                ' is present.
                If oContact.Photo2 Is Nothing Then
                    Dim oMemStream As New MemoryStream
                    Dim binaryImage2() As Byte = New Byte(CInt(oMemStream.Length - 1)) {}
                    oMemStream.Read(binaryImage2, 0, binaryImage2.Length)
                    oCommand.Parameters.Add("Photo2", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexLongVarBinary)).Value = binaryImage2
                Else
                    oCommand.Parameters.Add("Photo2", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexLongVarBinary)).Value = oContact.Photo2
                End If

                ' ContactListID and ColorCodingID are the last two placeholders, and they must
                ' stay last to match the column list.
                oCommand.Parameters.Add("ContactListID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oContact.ContactListID
                oCommand.Parameters.Add("ColorCodingID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oContact.ColorCodingID
                oCommand.ExecuteNonQuery()
                ' Counts rows actually inserted. The Finally message uses this count, so after a
                ' failure it shows how many rows were written before the error.
                iContact += 1
            Next
            ' The flag is set only after the loop completes without an exception.
            bNoError = True
        Catch oEx As Exception
            bNoError = False
            ' Only the message text of the original exception is carried into the new one,
            ' prefixed with the class and method names.
            Throw New Exception("CAMFIO ExportContacts2MDB: " & oEx.Message)
        Finally
            ' The Finally block runs on both success and failure. If the failure happened before
            ' the connection was created, oConnection is Nothing and the Close is skipped.
            oCommand = Nothing
            If Not oConnection Is Nothing Then oConnection.InnerConnection.Close()
            ' The message box appears in both the success and the failure path, after the
            ' connection is closed and before any exception reaches the caller.
            xstr = "Successfully exported " & iContact & " items."
            MsgBox(xstr, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
        ' Reached only when no exception occurred, because the Catch always rethrows, so the value
        ' returned here is True.
        Return bNoError
    End Function
#End Region

#End Region

End Class
