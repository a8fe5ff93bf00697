' Stand-in for the document vault's interop library and for the vault itself, which cannot be had
' here. It holds only the types and members that the two add-ins call, and keeps the vault's
' lists, data cards and loaded add-ins in memory so that the add-ins run as they would in the vault.

Public Enum EdmCmdType
    EdmCmd_PostState
    EdmCmd_OnBeforeSaveVariable
End Enum

Public Structure EdmAddInInfo
    Public mbsAddInName As String
    Public mbsCompany As String
    Public mbsDescription As String
    Public mlAddInVersion As Integer
    Public mlRequiredVersionMajor As Integer
    Public mlRequiredVersionMinor As Integer
End Structure

Public Structure EdmCmd
    Public meCmdType As EdmCmdType
    Public mpoVault As IEdmVault5
    Public mlParentWnd As Integer
    Public mpoExtra As Object
    Public mbsComment As String
End Structure

Public Structure EdmCmdData
    Public mbsStrData1 As String
    Public mbsStrData2 As String
    Public mpoExtra As Object
End Structure

Public Interface IEdmAddIn5
    Sub GetAddInInfo(ByRef poInfo As EdmAddInInfo, ByVal poVault As IEdmVault5, ByVal poCmdMgr As IEdmCmdMgr5)
    Sub OnCmd(ByRef poCmd As EdmCmd, ByRef ppoData As System.Array)
End Interface

Public Interface IEdmVault5
    Sub MsgBox(ByVal lParentWnd As Integer, ByVal bsMessage As String)
    Function GetDictionary(ByVal bsName As String, ByVal bCreate As Boolean) As IEdmDictionary5
End Interface

Public Interface IEdmCmdMgr5
    Sub AddHook(ByVal eCmdType As EdmCmdType, ByVal poExtra As Object)
End Interface

Public Interface IEdmEnumeratorVariable5
    Sub GetVar(ByVal bsVarName As String, ByVal bsCfgName As String, ByRef poValue As Object)
    ' The add-ins always pass False as the last argument; the stand-in has no use for it.
    Sub SetVar(ByVal bsVarName As String, ByVal bsCfgName As String, ByVal poValue As Object, ByVal bFlag As Boolean)
End Interface

Public Interface IEdmStrLst5
    Function GetHeadPosition() As IEdmPos5
    Function GetNext(ByVal poPos As IEdmPos5) As String
End Interface

Public Interface IEdmPos5
    ReadOnly Property IsNull As Boolean
End Interface

Public Interface IEdmDictionary5
    Function StringFindValues(ByVal bsValueStart As String) As IEdmPos5
    Sub StringGetNextAssoc(ByVal poPos As IEdmPos5, ByRef pbsKey As String, ByRef pbsValue As String)
    Function StringGetAt(ByVal bsKey As String, ByRef pbsValue As String) As Boolean
End Interface

''' <summary>A position in a list: the items it walks and the index of the next one.</summary>
Public Class EdmPos
    Implements IEdmPos5

    Friend ReadOnly Items As IList
    Friend Index As Integer

    Friend Sub New(ByVal items As IList)
        Me.Items = items
    End Sub

    Public ReadOnly Property IsNull As Boolean Implements IEdmPos5.IsNull
        Get
            Return Index >= Items.Count
        End Get
    End Property

    Friend Function TakeNext() As Object
        TakeNext = Items(Index)
        Index += 1
    End Function
End Class

''' <summary>A list of strings, such as a file's configuration names, walked in order.</summary>
Public Class EdmStrLst
    Inherits List(Of String)
    Implements IEdmStrLst5

    Public Function GetHeadPosition() As IEdmPos5 Implements IEdmStrLst5.GetHeadPosition
        Return New EdmPos(Me)
    End Function

    Public Function GetNext(ByVal poPos As IEdmPos5) As String Implements IEdmStrLst5.GetNext
        Return CType(poPos, EdmPos).TakeNext()
    End Function
End Class

''' <summary>One of the vault's named lists: keys to values, kept in the order they were added.</summary>
Public Class EdmDictionary
    Inherits Dictionary(Of String, String)
    Implements IEdmDictionary5

    Public Function StringFindValues(ByVal bsValueStart As String) As IEdmPos5 Implements IEdmDictionary5.StringFindValues
        Return New EdmPos(Me.Where(Function(entry) entry.Value.StartsWith(bsValueStart, StringComparison.Ordinal)).ToList())
    End Function

    Public Sub StringGetNextAssoc(ByVal poPos As IEdmPos5, ByRef pbsKey As String, ByRef pbsValue As String) Implements IEdmDictionary5.StringGetNextAssoc
        Dim entry As KeyValuePair(Of String, String) = CType(poPos, EdmPos).TakeNext()
        pbsKey = entry.Key
        pbsValue = entry.Value
    End Sub

    Public Function StringGetAt(ByVal bsKey As String, ByRef pbsValue As String) As Boolean Implements IEdmDictionary5.StringGetAt
        If Not ContainsKey(bsKey) Then Return False
        pbsValue = Me(bsKey)
        Return True
    End Function
End Class

''' <summary>An add-in loaded into the vault: what it told about itself and the commands it hooked.</summary>
Public Class EdmLoadedAddIn
    Implements IEdmCmdMgr5

    Public ReadOnly AddIn As IEdmAddIn5
    Public Info As EdmAddInInfo
    Public ReadOnly Hooks As New List(Of EdmCmdType)

    Friend Sub New(ByVal addIn As IEdmAddIn5)
        Me.AddIn = addIn
    End Sub

    Public Sub AddHook(ByVal eCmdType As EdmCmdType, ByVal poExtra As Object) Implements IEdmCmdMgr5.AddHook
        Hooks.Add(eCmdType)
    End Sub
End Class

''' <summary>The vault: loads add-ins, keeps its named lists and sends commands to the add-ins that hooked them.</summary>
Public Class EdmVault
    Implements IEdmVault5

    Private ReadOnly AddIns As New List(Of EdmLoadedAddIn)
    ''' <summary>Where the vault's message boxes are written.</summary>
    Public Output As IO.TextWriter = Console.Out
    Private ReadOnly Dictionaries As New Dictionary(Of String, EdmDictionary)

    Public Function LoadAddIn(ByVal addIn As IEdmAddIn5) As EdmLoadedAddIn
        Dim loaded As New EdmLoadedAddIn(addIn)
        addIn.GetAddInInfo(loaded.Info, Me, loaded)
        AddIns.Add(loaded)
        Return loaded
    End Function

    Public Sub MsgBox(ByVal lParentWnd As Integer, ByVal bsMessage As String) Implements IEdmVault5.MsgBox
        Output.WriteLine(bsMessage)
    End Sub

    Public Function GetDictionary(ByVal bsName As String, ByVal bCreate As Boolean) As IEdmDictionary5 Implements IEdmVault5.GetDictionary
        If bCreate AndAlso Not Dictionaries.ContainsKey(bsName) Then Dictionaries(bsName) = New EdmDictionary
        Return If(Dictionaries.ContainsKey(bsName), Dictionaries(bsName), Nothing)
    End Function

    ''' <summary>Sends one command, with its data, to each add-in that hooked its type.</summary>
    Public Sub Send(ByVal cmd As EdmCmd, ByVal data As System.Array)
        cmd.mpoVault = Me
        For Each loaded In AddIns
            If loaded.Hooks.Contains(cmd.meCmdType) Then loaded.AddIn.OnCmd(cmd, data)
        Next
    End Sub

    ''' <summary>Changes the states of several files at once: one command, one data item a file.</summary>
    Public Sub ChangeStates(ByVal ParamArray files() As (Name As String, State As String))
        Send(New EdmCmd With {.meCmdType = EdmCmdType.EdmCmd_PostState},
             files.Select(Function(file) New EdmCmdData With {.mbsStrData1 = file.Name, .mbsStrData2 = file.State}).ToArray())
    End Sub
End Class

''' <summary>
''' A file's data card: its variables by name and configuration, and the file's configuration list.
''' Every SetVar, the user's or an add-in's, is a save that stores the value and sends the save event.
''' </summary>
Public Class EdmCard
    Implements IEdmEnumeratorVariable5

    Public ReadOnly Configurations As New EdmStrLst
    Private ReadOnly Vault As EdmVault
    Private ReadOnly Values As New Dictionary(Of (String, String), Object)

    Public Sub New(ByVal vault As EdmVault)
        Me.Vault = vault
    End Sub

    Public Sub GetVar(ByVal bsVarName As String, ByVal bsCfgName As String, ByRef poValue As Object) Implements IEdmEnumeratorVariable5.GetVar
        If Values.ContainsKey((bsVarName, bsCfgName)) Then poValue = Values((bsVarName, bsCfgName))
    End Sub

    Public Sub SetVar(ByVal bsVarName As String, ByVal bsCfgName As String, ByVal poValue As Object, ByVal bFlag As Boolean) Implements IEdmEnumeratorVariable5.SetVar
        Values((bsVarName, bsCfgName)) = poValue
        Vault.Send(New EdmCmd With {.meCmdType = EdmCmdType.EdmCmd_OnBeforeSaveVariable, .mbsComment = bsVarName, .mpoExtra = Me},
                   New EdmCmdData() {New EdmCmdData With {.mpoExtra = Configurations}})
    End Sub
End Class
