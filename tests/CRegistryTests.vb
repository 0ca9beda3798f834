''' <summary>
''' Checks the registry wrapper against the live registry, with one subkey per test under
''' Software\ConfigTests. Theories run once for every RootKey member supplied by Hives, while facts
''' cover single hives. Each test gets its keys through Fresh, which deletes any leftover copy and
''' records the key, and Dispose deletes every recorded key afterwards. Besides plain reads and
''' writes, the tests pin down defaults on missing data, recursive deletion, SetValue's create flag,
''' and how ForceCurrentUser redirects machine-wide access to the current user.
''' </summary>
Public Class CRegistryTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so a ForceCurrentUser value set in one test does
    ''' not carry into another.
    ''' </summary>
    Private ReadOnly Reg As New CRegistry
    Private ReadOnly Used As New List(Of Tuple(Of RootKey, String))

    ' Gives a test a key of its own, clearing what an earlier run may have left; Dispose removes it.
    Private Function Fresh(ByVal Hive As RootKey, ByVal Name As String) As String
        ' The path depends only on Name, so calling Fresh with the same Name for two hives yields
        ' the same string for both.
        Dim SubKey As String = "Software\ConfigTests." & Name
        ' The result is ignored because a missing key is the usual case here, and it just gives
        ' False.
        Reg.DeleteKey(Hive, SubKey)
        Used.Add(Tuple.Create(Hive, SubKey))
        Return SubKey
    End Function

    Public Shared ReadOnly Property Hives As IEnumerable(Of Object())
        Get
            ' Wraps each RootKey member in a one-element array, which is the row shape MemberData
            ' passes as the theory's single argument.
            Return From Hive In [Enum].GetValues(GetType(RootKey)).Cast(Of RootKey)() Select New Object() {Hive}
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Entry As Tuple(Of RootKey, String) In Used
            ' Each DeleteKey removes the key with everything under it, and a key that is already
            ' gone only yields False.
            Reg.DeleteKey(Entry.Item1, Entry.Item2)
        Next
    End Sub

    <Theory, MemberData(NameOf(Hives))>
    Public Sub GetValueStringReadsAStringValue(ByVal Hive As RootKey)
        Dim SubKey As String = Fresh(Hive, "GetValueString")
        Reg.CreateKey(Hive, SubKey)
        Reg.SetValue(Hive, SubKey, "Name", "value", False)
        Assert.Equal("value", Reg.GetValueString(Hive, SubKey, "Name", "default"))
    End Sub

    <Theory, MemberData(NameOf(Hives))>
    Public Sub GetValueIntReadsAnIntegerValue(ByVal Hive As RootKey)
        Dim SubKey As String = Fresh(Hive, "GetValueInt")
        Reg.CreateKey(Hive, SubKey)
        Reg.SetValue(Hive, SubKey, "Count", 42, False)
        Assert.Equal(42, Reg.GetValueInt(Hive, SubKey, "Count", -1))
    End Sub

    <Theory, MemberData(NameOf(Hives))>
    Public Sub GetAllValueNameStringsListsTheValueNames(ByVal Hive As RootKey)
        Dim SubKey As String = Fresh(Hive, "GetAllValueNameStrings")
        Reg.CreateKey(Hive, SubKey)
        Reg.SetValue(Hive, SubKey, "First", "1", False)
        Reg.SetValue(Hive, SubKey, "Second", 2, False)
        Dim Names As String() = Reg.GetAllValueNameStrings(Hive, SubKey)
        ' The names are sorted because this test does not check the order in which they come back.
        Array.Sort(Names)
        Assert.Equal(New String() {"First", "Second"}, Names)
    End Sub

    <Theory, MemberData(NameOf(Hives))>
    Public Sub KeyExistsTellsWhetherTheKeyIsThere(ByVal Hive As RootKey)
        Dim SubKey As String = Fresh(Hive, "KeyExists")
        Assert.False(Reg.KeyExists(Hive, SubKey))
        Reg.CreateKey(Hive, SubKey)
        Assert.True(Reg.KeyExists(Hive, SubKey))
    End Sub

    <Theory, MemberData(NameOf(Hives))>
    Public Sub CreateKeyCreatesTheKey(ByVal Hive As RootKey)
        Dim SubKey As String = Fresh(Hive, "CreateKey")
        Assert.True(Reg.CreateKey(Hive, SubKey))
        ' DeleteKey gives True only for a key that is there.
        Assert.True(Reg.DeleteKey(Hive, SubKey))
    End Sub

    <Theory, MemberData(NameOf(Hives))>
    Public Sub DeleteKeyRemovesTheKeyWithAllUnderIt(ByVal Hive As RootKey)
        Dim SubKey As String = Fresh(Hive, "DeleteKey")
        Reg.CreateKey(Hive, SubKey & "\Child")
        Reg.SetValue(Hive, SubKey & "\Child", "Name", "value", False)
        Assert.True(Reg.DeleteKey(Hive, SubKey))
        ' Reading the child value after its parent is deleted gives the default, which shows the
        ' child went too.
        Assert.Equal("default", Reg.GetValueString(Hive, SubKey & "\Child", "Name", "default"))
        Assert.False(Reg.KeyExists(Hive, SubKey))
    End Sub

    <Theory, MemberData(NameOf(Hives))>
    Public Sub SetValueWritesAValue(ByVal Hive As RootKey)
        Dim SubKey As String = Fresh(Hive, "SetValue")
        Reg.CreateKey(Hive, SubKey)
        Assert.True(Reg.SetValue(Hive, SubKey, "Name", "written", False))
        Assert.Equal("written", Reg.GetValueString(Hive, SubKey, "Name", "default"))
    End Sub

    <Fact>
    Public Sub SetValueCreatesAMissingKeyOnlyWhenAsked()
        Dim SubKey As String = Fresh(RootKey.HKEY_CURRENT_USER, "Create")
        ' With the create flag False, a missing key makes the write fail and leaves no key behind.
        Assert.False(Reg.SetValue(RootKey.HKEY_CURRENT_USER, SubKey, "Name", "new", False))
        Assert.False(Reg.KeyExists(RootKey.HKEY_CURRENT_USER, SubKey))
        Assert.True(Reg.SetValue(RootKey.HKEY_CURRENT_USER, SubKey, "Name", "new", True))
        Assert.Equal("new", Reg.GetValueString(RootKey.HKEY_CURRENT_USER, SubKey, "Name", "default"))

        Dim Forced As String = Fresh(RootKey.HKEY_CURRENT_USER, "CreateForcedGameEx")
        ' This is the same path as Forced in the machine-wide hive, registered only so that any
        ' leftover is cleared before and after.
        Fresh(RootKey.HKEY_LOCAL_MACHINE, "CreateForcedGameEx")
        ' With the flag set, a machine-wide write with create True lands in the current user's
        ' hive, and the machine-wide key stays absent.
        Reg.ForceCurrentUser = True
        Assert.True(Reg.SetValue(RootKey.HKEY_LOCAL_MACHINE, Forced, "Name", "forced", True))
        Assert.Equal("forced", Reg.GetValueString(RootKey.HKEY_CURRENT_USER, Forced, "Name", "default"))
        Assert.False(Reg.KeyExists(RootKey.HKEY_LOCAL_MACHINE, Forced))
    End Sub

    <Fact>
    Public Sub MachineWideReadFallsBackToTheCurrentUser()
        Dim Plain As String = Fresh(RootKey.HKEY_LOCAL_MACHINE, "Fallback")
        Dim Matched As String = Fresh(RootKey.HKEY_LOCAL_MACHINE, "FallbackGameEx")
        ' The current-user keys share their paths with Plain and Matched, which gives the
        ' machine-wide reads something to fall back to.
        For Each SubKey As String In {Fresh(RootKey.HKEY_CURRENT_USER, "Fallback"), Fresh(RootKey.HKEY_CURRENT_USER, "FallbackGameEx")}
            Reg.CreateKey(RootKey.HKEY_CURRENT_USER, SubKey)
            Reg.SetValue(RootKey.HKEY_CURRENT_USER, SubKey, "Name", "user", False)
        Next

        Assert.Equal("user", Reg.GetValueString(RootKey.HKEY_LOCAL_MACHINE, Plain, "Name", "default"))
        ' Falling back for Plain leaves the flag off, while the read of the GameEx path turns it
        ' on.
        Assert.False(Reg.ForceCurrentUser)
        Assert.Equal("user", Reg.GetValueString(RootKey.HKEY_LOCAL_MACHINE, Matched, "Name", "default"))
        Assert.True(Reg.ForceCurrentUser)

        ' Once the flag is on, a machine-wide write with create False succeeds because it goes to
        ' the existing current-user key.
        Assert.True(Reg.SetValue(RootKey.HKEY_LOCAL_MACHINE, Matched, "Written", "forced", False))
        Assert.Equal("forced", Reg.GetValueString(RootKey.HKEY_CURRENT_USER, Matched, "Written", "default"))
        Assert.False(Reg.KeyExists(RootKey.HKEY_LOCAL_MACHINE, Matched))

        ' A subkey the readers do not match is written where it is read: in the machine-wide hive.
        Reg.CreateKey(RootKey.HKEY_LOCAL_MACHINE, Plain)
        Assert.True(Reg.SetValue(RootKey.HKEY_LOCAL_MACHINE, Plain, "Written", "machine", False))
        Assert.Equal("machine", Reg.GetValueString(RootKey.HKEY_LOCAL_MACHINE, Plain, "Written", "default"))
    End Sub

    <Fact>
    Public Sub MissingKeyOrValueGivesTheDefault()
        Dim SubKey As String = Fresh(RootKey.HKEY_CURRENT_USER, "Missing")
        Assert.Equal("default", Reg.GetValueString(RootKey.HKEY_CURRENT_USER, SubKey, "Name", "default"))
        ' Before the key exists, both getters return the supplied default, and the name list is
        ' empty rather than Nothing.
        Assert.Equal(-1, Reg.GetValueInt(RootKey.HKEY_CURRENT_USER, SubKey, "Name", -1))
        Assert.Empty(Reg.GetAllValueNameStrings(RootKey.HKEY_CURRENT_USER, SubKey))

        Reg.CreateKey(RootKey.HKEY_CURRENT_USER, SubKey)
        Assert.Equal("default", Reg.GetValueString(RootKey.HKEY_CURRENT_USER, SubKey, "Name", "default"))
        Assert.Equal(-1, Reg.GetValueInt(RootKey.HKEY_CURRENT_USER, SubKey, "Name", -1))
    End Sub

    <Fact>
    Public Sub GetValueIntConvertsNumericTextOnly()
        Dim SubKey As String = Fresh(RootKey.HKEY_CURRENT_USER, "IntText")
        Reg.CreateKey(RootKey.HKEY_CURRENT_USER, SubKey)
        Reg.SetValue(RootKey.HKEY_CURRENT_USER, SubKey, "Number", "12", False)
        Reg.SetValue(RootKey.HKEY_CURRENT_USER, SubKey, "Word", "twelve", False)
        ' A string value holding digits converts to its number, while text that is not numeric
        ' gives the default.
        Assert.Equal(12, Reg.GetValueInt(RootKey.HKEY_CURRENT_USER, SubKey, "Number", -1))
        Assert.Equal(-1, Reg.GetValueInt(RootKey.HKEY_CURRENT_USER, SubKey, "Word", -1))
    End Sub

    <Fact>
    Public Sub DeleteKeyOfAMissingKeyGivesFalse()
        Assert.False(Reg.DeleteKey(RootKey.HKEY_CURRENT_USER, Fresh(RootKey.HKEY_CURRENT_USER, "NeverMade")))
    End Sub

    <Fact>
    Public Sub SetValueOfNothingGivesFalseAndWritesNothing()
        Dim SubKey As String = Fresh(RootKey.HKEY_CURRENT_USER, "Nothing")
        Reg.CreateKey(RootKey.HKEY_CURRENT_USER, SubKey)
        ' Passing Nothing as the value fails, and the empty name list confirms that no value was
        ' created.
        Assert.False(Reg.SetValue(RootKey.HKEY_CURRENT_USER, SubKey, "Name", Nothing, False))
        Assert.Empty(Reg.GetAllValueNameStrings(RootKey.HKEY_CURRENT_USER, SubKey))
    End Sub
End Class
