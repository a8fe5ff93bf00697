Imports System.Windows.Forms

''' <summary>
''' Implements the vault add-in interface: GetAddInInfo runs first to describe the add-in and
''' register the state-change hook, and OnCmd then receives each hooked command together with
''' its per-file data array.
''' </summary>
Public Class Exercise6

    Implements EdmLib.IEdmAddIn5

    ''' <summary>
    ''' Errors are caught and shown rather than rethrown, so a failing AddHook still returns
    ''' normally and leaves the hook unregistered.
    ''' </summary>
    Public Sub GetAddInInfo(ByRef poInfo As EdmLib.EdmAddInInfo, ByVal poVault As EdmLib.IEdmVault5, ByVal poCmdMgr As EdmLib.IEdmCmdMgr5) Implements EdmLib.IEdmAddIn5.GetAddInInfo

        Try

            'Fill in basic add-in info that is displayed in the add-in manager
            poInfo.mbsAddInName = "Exercise 6 VB.NET Add-In"
            poInfo.mbsCompany = "EPDM API Fundamentals Course"
            poInfo.mbsDescription = "Exercise demonstrating responding to a change state event."
            poInfo.mlAddInVersion = 1

            'Set minimum version of EPDM required for this add-in
            poInfo.mlRequiredVersionMajor = 6
            poInfo.mlRequiredVersionMinor = 4

            'Add hook for state change commands
            poCmdMgr.AddHook(EdmLib.EdmCmdType.EdmCmd_PostState, Nothing)

        Catch Ex As System.Runtime.InteropServices.COMException

            'Example error handling.
            MessageBox.Show("HRESULT = 0x" + Ex.ErrorCode.ToString("X") + vbNewLine + Ex.Message)

        Catch Ex As Exception

            'Example error handling.
            MessageBox.Show(Ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Builds a single message from every file in ppoData whose new state equals "Approved", so
    ''' the user sees one box per command rather than one per file.
    ''' </summary>
    Public Sub OnCmd(ByRef poCmd As EdmLib.EdmCmd, ByRef ppoData As System.Array) Implements EdmLib.IEdmAddIn5.OnCmd

        ' COM failures show the HRESULT in hex, for example an ErrorCode of -2147467259 prints
        ' as 0x80004005, because ToString("X") formats the negative value's two's-complement
        ' bits.
        Try

            'Create variable for message
            Dim sMessage As String = ""

            'Get the command type
            Select Case poCmd.meCmdType
                ' Each matching name is followed by a line break, and the suffix comes after
                ' the last one, so a.sldprt and b.sldprt give two name lines and then " has
                ' been approved." on a third; with no match sMessage stays empty and nothing
                ' is shown.
                Case EdmLib.EdmCmdType.EdmCmd_PostState
                    'State changed

                    'The ppoData array will contain an element for every EPDM file whose state was
                    'changed. The array contains structures of EdmCmdData type.
                    Dim poEDCmdData As EdmLib.EdmCmdData

                    'Loop through the array of EDM files
                    For Each poEDCmdData In ppoData

                        'The states were changed to "Approved"
                        If poEDCmdData.mbsStrData2 = "Approved" Then

                            'The name of the file is given in mbsStrData1
                            sMessage = sMessage & poEDCmdData.mbsStrData1 & vbCrLf
                        End If

                    Next

                    'If we made a message then...
                    If sMessage.Length > 0 Then

                        'Display message
                        poCmd.mpoVault.MsgBox(poCmd.mlParentWnd, sMessage & " has been approved.")
                    End If

                ' Reached for any command type other than PostState, and the notice uses the
                ' vault's message box with the command's parent window.
                Case Else
                    poCmd.mpoVault.MsgBox(poCmd.mlParentWnd, "An unknown command type was issued.")

            End Select

        Catch Ex As System.Runtime.InteropServices.COMException

            'Example error handling.
            MessageBox.Show("HRESULT = 0x" + Ex.ErrorCode.ToString("X") + vbNewLine + Ex.Message)

        Catch Ex As Exception

            'Example error handling.
            MessageBox.Show(Ex.Message)

        End Try


    End Sub

End Class
