' Tests the state-change add-in by sending commands through the vault and reading the messages it
' shows. Each test gets a new vault whose message boxes are written to a string writer, and Shown
' returns everything written so far.
Imports EdmLib
Imports Xunit

Public Class Exercise6Tests

    Private ReadOnly Vault As New EdmVault With {.Output = New IO.StringWriter}
    Private ReadOnly Loaded As EdmLoadedAddIn = Vault.LoadAddIn(New Exercise6.Exercise6)

    Private ReadOnly Property Shown As String
        Get
            Return Vault.Output.ToString()
        End Get
    End Property

    <Fact>
    Sub DescribesItselfAndHooksStateChanges()
        Assert.Equal("Exercise 6 VB.NET Add-In", Loaded.Info.mbsAddInName)
        Assert.NotEmpty(Loaded.Info.mbsCompany)
        Assert.NotEmpty(Loaded.Info.mbsDescription)
        Assert.Equal({1, 6, 4}, {Loaded.Info.mlAddInVersion, Loaded.Info.mlRequiredVersionMajor, Loaded.Info.mlRequiredVersionMinor})
        Assert.Equal(EdmCmdType.EdmCmd_PostState, Assert.Single(Loaded.Hooks))
    End Sub

    <Fact>
    Sub NamesTheApprovedFilesInOneMessageAndLeavesOthersOut()
        ' Three files go in one command. The expected message lists each approved name followed by
        ' vbCrLf, then " has been approved.", then the newline MsgBox adds.
        Vault.ChangeStates(("a.part", "Approved"), ("b.part", "Draft"), ("c.drawing", "Approved"))
        Assert.Equal("a.part" & vbCrLf & "c.drawing" & vbCrLf & " has been approved." & Environment.NewLine, Shown)
    End Sub

    <Fact>
    Sub NoFileInExactlyApprovedGivesNoMessage()
        ' The match is exact and case-sensitive: "approved" and "Approved " do not count, and the
        ' test expects no message at all.
        Vault.ChangeStates(("a.part", "approved"), ("b.part", "Approved "), ("c.part", "Draft"))
        Assert.Equal("", Shown)
    End Sub

    <Fact>
    Sub AnotherCommandTypeIsReportedAsUnknown()
        ' OnCmd is called directly and bypasses Send, so the test sets mpoVault itself and no hook
        ' list is checked.
        Loaded.AddIn.OnCmd(New EdmCmd With {.meCmdType = EdmCmdType.EdmCmd_OnBeforeSaveVariable, .mpoVault = Vault}, New EdmCmdData() {})
        Assert.Equal("An unknown command type was issued." & Environment.NewLine, Shown)
    End Sub

End Class
