' Tests the card variable add-in only through card saves and reads, with a vault that holds a
' three-entry Projects list. xUnit builds a new instance for each test, so every test gets a fresh
' vault, a fresh list and a fresh card.
Imports EdmLib
Imports Xunit

Public Class CardVariablesTests

    Private ReadOnly Vault As New EdmVault
    Private ReadOnly Loaded As EdmLoadedAddIn = Vault.LoadAddIn(New CardVariables.CardVariables)
    ''' <summary>
    ''' Field initializers run in order before the constructor body, so Vault already exists when
    ''' CardOf runs.
    ''' </summary>
    Private ReadOnly Card As EdmCard = CardOf("@")

    Sub New()
        ' Passing True creates the list. The vault keeps this instance, so the add-in sees these
        ' entries.
        Dim projects As EdmDictionary = Vault.GetDictionary("Projects", True)
        ' "Bridge Deck" comes first among the values that begin with "Bridge".
        projects("1043") = "Bridge Deck"
        ' Test 299 still expects 1042, so only an exact name match counts.
        projects("1042") = "Bridge"
        projects("7") = "Road"
    End Sub

    Private Function CardOf(ParamArray configurations() As String) As EdmCard
        CardOf = New EdmCard(Vault)
        CardOf.Configurations.AddRange(configurations)
    End Function

    Private Shared Function Read(card As EdmCard, name As String, Optional configuration As String = "@") As String
        ' GetVar leaves the value unchanged when nothing is stored, so an unset variable reads as
        ' "".
        Dim value As Object = ""
        card.GetVar(name, configuration, value)
        Return value
    End Function

    <Fact>
    Sub DescribesItselfAndHooksVariableSaves()
        Assert.Equal("VB.NET Card Variable Add-In", Loaded.Info.mbsAddInName)
        Assert.NotEmpty(Loaded.Info.mbsCompany)
        Assert.NotEmpty(Loaded.Info.mbsDescription)
        ' The add-in reports version 1 and needs vault 6.4.
        Assert.Equal({1, 6, 4}, {Loaded.Info.mlAddInVersion, Loaded.Info.mlRequiredVersionMajor, Loaded.Info.mlRequiredVersionMinor})
        Assert.Equal(EdmCmdType.EdmCmd_OnBeforeSaveVariable, Assert.Single(Loaded.Hooks))
    End Sub

    <Fact>
    Sub ProjectNameFillsInTheNumberOfTheExactMatchOnly()
        Card.SetVar("Project Name", "@", "Bridge", False)
        Assert.Equal("1042", Read(Card, "Project Number"))
    End Sub

    <Fact>
    Sub ProjectNumberFillsInTheName()
        Card.SetVar("Project Number", "@", "7", False)
        Assert.Equal("Road", Read(Card, "Project Name"))
    End Sub

    <Fact>
    Sub NoMatchEmptiesTheOtherAndTheOwnWriteOnlyClearsTheFlag()
        ' The number 7 fills in the name Road. Then "Tunnel" matches nothing, so the number is
        ' emptied.
        Card.SetVar("Project Number", "@", "7", False)
        Card.SetVar("Project Name", "@", "Tunnel", False)
        Assert.Equal("", Read(Card, "Project Number"))
        Assert.Equal("Tunnel", Read(Card, "Project Name"))

        ' After the add-in's own write, a user save of the number is handled again.
        Card.SetVar("Project Number", "@", "7", False)
        Assert.Equal("Road", Read(Card, "Project Name"))

        ' 99 is not in the list, so the name is emptied and the number stays.
        Card.SetVar("Project Number", "@", "99", False)
        Assert.Equal("", Read(Card, "Project Name"))
        Assert.Equal("99", Read(Card, "Project Number"))
    End Sub

    <Fact>
    Sub AValueAlreadyRightIsNotWritten()
        ' The recorder is loaded second and counts every save event, including the add-in's
        ' writes.
        Dim recorder As New SaveRecorder
        Vault.LoadAddIn(recorder)
        Card.SetVar("Project Number", "@", "7", False)
        Card.SetVar("Project Name", "@", "Road", False)
        ' Trace: saving the number 7 writes the name Road (two saves). Saving Road finds the
        ' number already 7 (three). Saving 7 finds the name already Road (four).
        Card.SetVar("Project Number", "@", "7", False)
        ' The user's three saves and the add-in's one write of the name.
        Assert.Equal(4, recorder.Saves)
    End Sub

    <Fact>
    Sub VariablesAreUnderAtOnlyWhenTheConfigurationListHoldsIt()
        ' Without "@" in the list, the test expects the values under the configuration "" and
        ' nothing under "@".
        Dim withoutAt = CardOf("Default")
        withoutAt.SetVar("Project Name", "", "Bridge", False)
        Assert.Equal("1042", Read(withoutAt, "Project Number", ""))
        Assert.Equal("", Read(withoutAt, "Project Number", "@"))

        Dim withAt = CardOf("Default", "@")
        withAt.SetVar("Project Name", "@", "Bridge", False)
        Assert.Equal("1042", Read(withAt, "Project Number", "@"))
    End Sub

    ''' <summary>A second add-in that counts the variables saved.</summary>
    Private Class SaveRecorder
        Implements IEdmAddIn5

        Public Saves As Integer

        Public Sub GetAddInInfo(ByRef poInfo As EdmAddInInfo, poVault As IEdmVault5, poCmdMgr As IEdmCmdMgr5) Implements IEdmAddIn5.GetAddInInfo
            poCmdMgr.AddHook(EdmCmdType.EdmCmd_OnBeforeSaveVariable, Nothing)
        End Sub

        ''' <summary>
        ''' Counts each command it gets, whatever its type.
        ''' </summary>
        Public Sub OnCmd(ByRef poCmd As EdmCmd, ByRef ppoData As Array) Implements IEdmAddIn5.OnCmd
            Saves += 1
        End Sub
    End Class

End Class
