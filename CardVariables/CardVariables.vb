Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports EdmLib

Public Class CardVariables : Implements IEdmAddIn5

    ''' <summary>
    ''' Describes the add-in to the vault and registers its one hook. Any error is shown in a
    ''' message box instead of being raised to the host.
    ''' </summary>
    Public Sub GetAddInInfo(ByRef poInfo As EdmLib.EdmAddInInfo, _
    ByVal poVault As EdmLib.IEdmVault5, _
    ByVal poCmdMgr As EdmLib.IEdmCmdMgr5) _
    Implements EdmLib.IEdmAddIn5.GetAddInInfo

        Try
            poInfo.mbsAddInName = "VB.NET Card Variable Add-In"
            poInfo.mbsCompany = "EPDM API Fundamentals Course"
            poInfo.mbsDescription = "Example demonstrating updating a card variable based on another."
            poInfo.mlAddInVersion = 1
            ' Together with the minor number below, this asks for at least version 6.4 of the
            ' vault API.
            poInfo.mlRequiredVersionMajor = 6
            poInfo.mlRequiredVersionMinor = 4

            ' OnCmd is only written to handle the variable save event requested here.
            poCmdMgr.AddHook(EdmCmdType.EdmCmd_OnBeforeSaveVariable, vbNullString)

        Catch ex As COMException
            ' Into catch, you know, if we encounter an error so that we can handle the error. This is what should happen, not just the program bombing out. 
            MsgBox("HRESULT = 0x" + ex.ErrorCode.ToString("X") + ControlChars.CrLf + ex.Message)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every registered event, but acts only on the variable save event. The comment of
    ''' the event says which card variable changed, and only the project name and the project
    ''' number are handled.
    ''' </summary>
    Public Sub OnCmd(ByRef poCmd As EdmLib.EdmCmd, ByRef ppoData As System.Array) Implements EdmLib.IEdmAddIn5.OnCmd

        Try
            Select Case poCmd.meCmdType
                Case EdmCmdType.EdmCmd_OnBeforeSaveVariable

                    ' A Static local keeps its value between calls on this instance. After the
                    ' add-in writes one field itself, it sets this flag. The next event for
                    ' either field then only clears the flag, so the add-in's own write does
                    ' not start another lookup.
                    Static Updating As Boolean = False
                    Dim v As IEdmEnumeratorVariable5 = poCmd.mpoExtra
                    Dim lst As IEdmStrLst5 = ppoData(0).mpoExtra
                    Dim ConfigName As String
                    Dim Comment As String = poCmd.mbsComment
                    ' Variables are read and written under "@" when the saved configuration
                    ' list contains it. Otherwise the empty configuration name is used.
                    If IsConfigInList(lst, "@") Then ConfigName = "@" Else ConfigName = ""

                    If Comment = "Project Name" Then
                        If Updating = True Then
                            Updating = False
                        Else
                            Dim projectName As String = ""
                            v.GetVar("Project Name", ConfigName, projectName)
                            Dim projNum As String = ""
                            v.GetVar("Project Number", ConfigName, projNum)
                            ' Going to update the Project Number using the Project and table. We're getting a dictionary object to access the "Projects" table. 
                            Dim projDict As IEdmDictionary5 = poCmd.mpoVault.GetDictionary("Projects", False)
                            Dim projNumVarCheck As String = ""
                            Dim rKey As String = ""
                            Dim rValue As String = ""
                            ' The position walks the list entries found for the name. Project
                            ' numbers are the keys and project names are the values.
                            Dim pos As IEdmPos5 = projDict.StringFindValues(projectName)

                            Do While Not pos.IsNull
                                projDict.StringGetNextAssoc(pos, rKey, rValue)

                                ' Only an exact match of the value is taken. If nothing
                                ' matches, the number becomes empty. For example, with an
                                ' entry "1042" = "Bridge", a name of "Bridge" and an empty
                                ' number, the number is set to "1042".
                                If rValue = projectName Then
                                    projNumVarCheck = rKey
                                    Exit Do
                                End If
                            Loop

                            ' Writing only when the value differs keeps the flag from being
                            ' set when nothing needs to change.
                            If projNumVarCheck <> projNum Then
                                Updating = True
                                v.SetVar("Project Number", ConfigName, projNumVarCheck, False)
                            End If

                        End If

                        ' Again well be going backwards if the project number is changed based on the project name. 
                    ElseIf Comment = "Project Number" Then

                        If Updating = True Then
                            Updating = False
                        Else
                            Dim projNumVar As String = ""
                            v.GetVar("Project Number", ConfigName, projNumVar)
                            Dim projName As String = ""
                            v.GetVar("Project Name", ConfigName, projName)
                            Dim projDictNumCheck As IEdmDictionary5 = poCmd.mpoVault.GetDictionary("Projects", False)
                            Dim projNameCheck As String = ""
                            ' This is the reverse lookup. The number is used directly as the
                            ' key, and the name stored under it is read.
                            projDictNumCheck.StringGetAt(projNumVar, projNameCheck)

                            ' With the same example, a number of "1042" and a name of "Road"
                            ' sets the name to "Bridge".
                            If projNameCheck <> projName Then
                                Updating = True
                                v.SetVar("Project Name", ConfigName, projNameCheck, False)
                            End If

                        End If

                    End If

            End Select
        Catch ex As COMException

            ' The HRESULT is shown in hexadecimal before the message text.
            MsgBox("HRESULT = 0x" + ex.ErrorCode.ToString("X") + ControlChars.CrLf + ex.Message)

        Catch ex As Exception

            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the list from its head and stops at the first exact match. It returns False for an
    ''' empty list, or if an error was shown along the way.
    ''' </summary>
    Private Function IsConfigInList(ByVal ConfigNames As EdmLib.IEdmStrLst5, ByVal ConfigName As String) As Boolean

        ' The result is set first, so any exit through a Catch block returns False.
        IsConfigInList = False
        Try

            Dim pos As EdmLib.IEdmPos5 = ConfigNames.GetHeadPosition()
            Do While Not pos.IsNull
                Dim CfgName As String = ConfigNames.GetNext(pos)
                If CfgName = ConfigName Then
                    IsConfigInList = True
                    Exit Do
                End If
            Loop

        Catch ex As COMException
            ' Into catch, you know, if we encounter an error so that we can handle the error. This is what should happen, not just the program bombing out. 
            MsgBox("HRESULT = 0x" + ex.ErrorCode.ToString("X") + ControlChars.CrLf + ex.Message)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

End Class
