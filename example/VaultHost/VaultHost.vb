' Loads two add-ins into an in-memory vault and prints the name, company, description, version and
' hooked commands that each one reports. It then reads console lines until input ends and turns
' each line into one vault action: a Projects list entry, a state change of several files sent as
' one command, or a card variable save. A save goes through the card to the vault, which passes it
' to the add-ins that hooked it, and the host then prints the card's project name and number.
Imports EdmLib

''' <summary>
''' Example host: does the vault's part through the stand-in vault. It loads both add-ins, prints what
''' they told about themselves, then turns each typed line into a vault command.
''' </summary>
Module VaultHost

    Const Usage As String = "Commands: projects <number>=<name> | state <file>=<state> [<file>=<state> ...] | card <variable>=<value>"

    Sub Main()
        Dim vault As New EdmVault
        For Each addIn As IEdmAddIn5 In {New Exercise6.Exercise6, New CardVariables.CardVariables}
            Dim loaded = vault.LoadAddIn(addIn)
            With loaded.Info
                Console.WriteLine($"{ .mbsAddInName} - { .mbsCompany}: { .mbsDescription}")
                Console.WriteLine($"  version { .mlAddInVersion}, needs { .mlRequiredVersionMajor}.{ .mlRequiredVersionMinor}, hooked: {String.Join(", ", loaded.Hooks)}")
            End With
        Next

        ' Variables are read and written under "@", so the card's configuration list holds it.
        Dim card As New EdmCard(vault)
        card.Configurations.Add("@")
        Console.WriteLine(Usage)

        Dim line As String = Console.ReadLine()
        ' ReadLine returns Nothing once input ends, which stops the loop.
        Do Until line Is Nothing
            ' A limit of 2 splits off only the command word, so the rest keeps its spaces.
            Dim words = line.Split({" "c}, 2)
            ' Each space-separated word is split at its first "=", so "state a.part=Approved
            ' b.part=Draft" gives ("a.part", "Approved") and ("b.part", "Draft").
            Dim pairs = If(words.Length < 2, {}, words(1).Split(" "c).Select(Function(word) word.Split({"="c}, 2)).ToArray())
            ' The whole rest is split at the first "=", so "card Project Name=Bridge" gives
            ' ("Project Name", "Bridge") and the name keeps its space.
            Dim pair = If(words.Length < 2, {}, words(1).Split({"="c}, 2))
            If words(0) = "projects" AndAlso pair.Length = 2 Then
                CType(vault.GetDictionary("Projects", True), EdmDictionary)(pair(0)) = pair(1)
            ElseIf words(0) = "state" AndAlso pairs.Length > 0 AndAlso pairs.All(Function(p) p.Length = 2) Then
                ' All files go in one call, so the add-ins get one command with one data item for
                ' each file.
                vault.ChangeStates(pairs.Select(Function(p) (p(0), p(1))).ToArray())
            ElseIf words(0) = "card" AndAlso pair.Length = 2 Then
                card.SetVar(pair(0), "@", pair(1), False)
                For Each name In {"Project Name", "Project Number"}
                    ' GetVar leaves the value unchanged when a variable is unset, so an unset
                    ' variable prints as empty.
                    Dim value As Object = ""
                    card.GetVar(name, "@", value)
                    Console.WriteLine($"{name}: {value}")
                Next
            Else
                Console.WriteLine(Usage)
            End If
            line = Console.ReadLine()
        Loop
    End Sub

End Module
