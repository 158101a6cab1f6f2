' Runs as a one-shot setup step: on load it silently registers two COM libraries, registers a
' conduit for creator ID "AMFS" pointing to TalriBex.exe beside this program, then quits.
' RegisterConduit converts the ID, removes any existing registration, registers the new settings
' and calls RestartHotSyncMgr. All errors go to one handler that either resumes or reports and
' returns False.
Option Explicit On

Imports PDStandardLib
Imports PDDirectLib

Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Wait is True, so each regsvr32 run finishes before the next step starts; its exit code
        ' is not checked.
        Call Shell("regsvr32 -s ComDirect.dll", AppWinStyle.MinimizedFocus, True)
        Call Shell("regsvr32 -s ComStandard.dll", AppWinStyle.MinimizedFocus, True)

        ' The Boolean result is discarded; failures surface only as message boxes.
        Call RegisterConduit("AMFS")

        Application.Exit()
    End Sub

    Private Function RegisterConduit(ByVal strConduitCreatorID As String) As Boolean
        'Registering Conduit
        Dim oPDCondInfo As PDConduitInfo
        Dim oCondMgr As PDCondMgr
        Dim lngCondID As Long
        Dim blnDeleteExist As Boolean
        Dim oExistConduitInfo As PDConduitInfo
        Dim oHotSyncUtility As PDHotSyncUtility

        oCondMgr = New PDCondMgr
        oPDCondInfo = New PDConduitInfo
        oExistConduitInfo = New PDConduitInfo
        oHotSyncUtility = New PDHotSyncUtility

        On Error GoTo MyError

        blnDeleteExist = True
        lngCondID = oCondMgr.StringToCreatorID(strConduitCreatorID)

        ' Zero means the string could not be converted, so the function returns False without
        ' changing any registration.
        If lngCondID = 0 Then 'Incorrect CreatorID
            MsgBox("CreatorID '" & strConduitCreatorID & "' was invalid.", MsgBoxStyle.Critical, "Invalid CreatorID")
            Exit Function
        End If

        'Check whether CreatorID is already registered or not.
        oExistConduitInfo = oCondMgr.GetConduitInfo(lngCondID)

        ' The flag is cleared only by the error handler, so if GetConduitInfo raises the tolerated
        ' error, Resume Next lands here and the unregister is skipped.
        If blnDeleteExist = True Then
            Call oCondMgr.UnregisterConduit(lngCondID)
        End If
        oExistConduitInfo = Nothing

        With oPDCondInfo
            'Setting values of the Conduit
            .COMClassID = Application.StartupPath & "\TalriBex.exe"
            .CreatorID = lngCondID
            .DeskTopDataDirectory = " "
            .HandHeldDB = " "
            .DeskTopDataFile = " "
            .DisplayName = "TalriBex"
            .Priority = 2
        End With

        Call oCondMgr.RegisterConduit(oPDCondInfo)

        'Check the conduit is really registered or not
        oExistConduitInfo = oCondMgr.GetConduitInfo(lngCondID)

        RegisterConduit = True

        Call oHotSyncUtility.RestartHotSyncMgr(0)

        Exit Function

MyError:
        ' Only this one error code is tolerated; any other error shows its description and number
        ' and returns False.
        If Err.Number - &H80040200 = 8223 Then
            Err.Clear()
            blnDeleteExist = False
            Resume Next
        End If
        MsgBox("Conduit registration failed." & vbCr & "Error Detail : " & Err.Description, MsgBoxStyle.Critical, "Conduit Registration Error : " & Err.Number)
        Exit Function

    End Function

End Class
