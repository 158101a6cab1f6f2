Option Compare Text

Imports IxlaVik.BRITEREXComponents
Imports IxlaVik.BRITEREXComponents.CAMFADO

Partial Public Class CAMFIO

    Public Enum IMPORT_FILE_FORMAT
        IMP_TEXT
        IMP_CSV
        IMP_MDB
        IMP_OUTLOOK
        IMP_BRITEREX81
        IMP_MDBAMF
        IMP_BRITEREX81CONTACTS
    End Enum

    Public Enum IMPORTEXPORT_OUTLOOK_MODE
        IEOM_ADDALL
        IEOM_OUTLOOKOVERAMF
        IEOM_AMFOVEROUTLOOK
    End Enum

    Public Enum EXPORT_FILE_FORMAT
        EXP_FORMAT_TEXT = 1
        EXP_FORMAT_CSV
        EXP_FORMAT_ACCESS
        EXP_FORMAT_HTML
        EXP_FORMAT_OUTLOOK
        EXP_FORMAT_XML
    End Enum

    '********************************************************************
    'Name : SaveInViewedAlarms 
    'Inputs specs: AlarmID:long
    'Functional description: Records the alarm as viewed
    'Change history: 22/07/2004    ; V1.0;
    '                               Creation
    '********************************************************************
    Public Sub SaveInViewedAlarms(AlarmID As Long)
        Dim SQL As Command
        Dim Err As System.Exception

        SQL = New Command(m_Session.AdoMode)
        Try
            SQL.Connection = m_Session.Connect2Database
            SQL.CommandText = "INSERT INTO ViewedAlarms(VA_AlarmID, VA_UserID,VA_Date) VALUES(?,?,?)"
            ' The alarm ID is stored negated, so alarm 42 is written as -42 and any match against
            ' VA_AlarmID needs the same sign change.
            SQL.Parameters.Add("VA_AlarmID", SQL.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = Convert.ToString(AlarmID * -1)
            ' The viewer is always recorded as user 0.
            SQL.Parameters.Add("VA_UserID", SQL.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = 0
            ' Now is the local date and time of this machine.
            SQL.Parameters.Add("VA_Date", SQL.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = Now
            SQL.ExecuteNonQuery()
            SQL.Parameters.Clear()
        Catch Err
            ' Only the message is kept, prefixed with the class and method name; the original
            ' exception type is not passed on.
            Throw New System.Exception("CAMFIO SaveInViewedAlarms: " & Err.Message)
        End Try
    End Sub

    '********************************************************************
    'Name : GetMaxEventID 
    'Outputs specs: Long
    'Functional description: Gets the Max EventID
    'Change history: 13/06/2003    ; V1.0;
    '                               Creation
    '********************************************************************
    Public Function GetMaxEventID() As Long
        Dim SQL As Command
        ' Late-bound, so Read, Close and the field lookup are resolved at run time.
        Dim RCDSet As Object
        Dim Err As System.Exception

        SQL = New Command(m_Session.AdoMode)
        Try
            SQL.Connection = m_Session.Connect2Database
            SQL.CommandText = "SELECT MAX(EVE_ID) as MAXID FROM Events"
            RCDSet = SQL.ExecuteReader
            ' If Read returns no row, or the null that MAX gives for an empty table, the function
            ' returns 0, the default for Long.
            If RCDSet.Read AndAlso Not IsDBNull(RCDSet("MAXID")) Then
                GetMaxEventID = RCDSet("MAXID")
            End If
            RCDSet.Close()
        Catch Err
            GetMaxEventID = 0
            Throw New System.Exception("CAMFIO GetMaxEventID: " & Err.Message)
        Finally
            ' Runs on both the success and the failure path.
            RCDSet = Nothing
            SQL = Nothing
        End Try
    End Function

    '********************************************************************
    'Name : GetMaxAlarmID 
    'Outputs specs: Long
    'Functional description: Gets the Max AlarmID
    'Change history: 13/06/2003    ; V1.0;
    '                               Creation
    '********************************************************************
    Public Function GetMaxAlarmID() As Long
        Dim SQL As Command
        Dim RCDSet As Object
        Dim Err As System.Exception

        SQL = New Command(m_Session.AdoMode)
        Try
            SQL.Connection = m_Session.Connect2Database
            SQL.CommandText = "SELECT MAX(ALA_ID) as MAXID FROM Alarms"
            RCDSet = SQL.ExecuteReader
            ' As in GetMaxEventID, the result is 0 when no row or a null is read.
            If RCDSet.Read AndAlso Not IsDBNull(RCDSet("MAXID")) Then
                GetMaxAlarmID = RCDSet("MAXID")
            End If
            RCDSet.Close()
        Catch Err
            GetMaxAlarmID = 0
            Throw New System.Exception("CAMFIO GetMaxAlarmID: " & Err.Message)
        Finally
            RCDSet = Nothing
            SQL = Nothing
        End Try
    End Function

End Class
