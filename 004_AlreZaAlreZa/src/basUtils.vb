Imports IxlaVik.BRITEREXComponents

Module basUtils

    Public Const MESSAGE_TITLE = "BRITEREX Daily Planner and PIM"
    Private m_Session As CSession

    '********************************************************************
    'Name : URLEncode 
    'Inputs specs: s As String
    'Outputs specs: String
    'Functional description: This function is used to URL encode a word or sentence 
    '                        as stated in the RFC1738 (http://rfc.net/rfc1738.html)
    'Change history: 09/02/2009    ; V1.0;
    '                               Creation
    '********************************************************************
    Public Function URLEncode(ByRef s As String) As String

        Dim u, [Char] As String
        Dim t As Integer
        Dim LoopCnt As Integer
        Dim Err As System.Exception

        Try
            u = ""
            ' Len of Nothing is 0, so Nothing or an empty string gives an empty result. The loop
            ' starts at 1 because Mid is 1-based.
            For LoopCnt = 1 To Len(s)
                [Char] = Mid(s, LoopCnt, 1)
                ' Only letters, digits and "-_." pass through; every other character, spaces and
                ' slashes included, is escaped as the bytes of its UTF-8 form: '?' becomes %3F
                ' and 'é' %C3%A9.
                t = InStr(1, "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-_.", [Char], CompareMethod.Binary)
                If (t = 0) Then
                    [Char] = String.Concat(System.Text.Encoding.UTF8.GetBytes([Char]).Select(Function(b) "%" & b.ToString("X2")))
                End If
                u = u + [Char]
            Next
            Return u
        Catch Err
            Throw New System.Exception("basUtils URLEncode: " & Err.Message)
        End Try
    End Function


    '********************************************************************
    'Name : Clear 
    'Functional description: Empties the collection
    'Change history: 14/12/2003    ; V1.0;
    '                               Creation
    '********************************************************************
    Sub Clear()
        Dim Err As System.Exception
        Dim TmpCol As New Collection
        Dim LoopCount As Int32

        Try
            ' Removes from the highest index down so the remaining indexes stay valid as items
            ' shift.
            For LoopCount = TmpCol.Count To 1 Step -1
                TmpCol.Remove(LoopCount)
            Next LoopCount
        Catch Err
            Throw New System.Exception("CAMFCollection: Clear " & Err.Message)
        End Try
    End Sub

End Module
