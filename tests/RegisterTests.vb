''' <summary>
''' Checks the registration helpers: key lengths and alphabet, that this machine's product key is
''' stable, that IsGoodKey accepts a trimmed lower-case key, that SimpleCrypt undoes itself, and
''' what CPUTest prints.
''' </summary>
Public Class RegisterTests
    Private Const VALID_CHARACTERS As String = "0123456789ABCDEFGHJKLMNPQRSTUVWXYZ"

    <Fact>
    Public Sub CreateProductKey_IsTwelveValidCharactersFromThisMachine()
        Dim key = CreateProductKey()
        Assert.Matches("^[" & VALID_CHARACTERS & "]{12}$", key)
        Assert.Equal(key, CreateProductKey())
    End Sub

    <Fact>
    Public Sub CreateKeyAndCreateRegisterKey_GiveOneValidCharacterForEachOneIn()
        ' One output character per input character: 16 in give 16 out, 12 give 12, and the
        ' register key ignores case.
        Assert.Matches("^[" & VALID_CHARACTERS & "]{16}$", CreateKey("BFEBFBFF000506E3", "GenuineIntel"))
        Dim register = CreateRegisterKey("AB12CD34EF56")
        Assert.Matches("^[" & VALID_CHARACTERS & "]{12}$", register)
        Assert.Equal(register, CreateRegisterKey("ab12cd34ef56"))
    End Sub

    <Fact>
    Public Sub IsGoodKey_TrimsAndIgnoresCaseAndRefusesAWrongKey()
        Dim key = CreateKey("BFEBFBFF000506E3", "GenuineIntel")
        ' Surrounding spaces and lower case are accepted, while a changed first character is
        ' refused.
        Assert.True(IsGoodKey("BFEBFBFF000506E3", "GenuineIntel", "  " & key.ToLower() & " "))
        Assert.False(IsGoodKey("BFEBFBFF000506E3", "GenuineIntel", "0" & key.Substring(1)))
    End Sub

    <Fact>
    Public Sub SimpleCrypt_SecondPassRestoresTheText()
        Dim hidden = SimpleCrypt("AB12-CD34")
        Assert.NotEqual("AB12-CD34", hidden)
        Assert.Equal("AB12-CD34", SimpleCrypt(hidden))
    End Sub

    <Fact>
    Public Sub PufIsRegistered_IsFalseWithNoKeyStored()
        ' Holds only where no key has been stored on the machine running the tests.
        Assert.False(pufIsRegistered())
    End Sub

    <Fact>
    Public Sub CPUTest_WritesTheProcessorAndSampleKeys()
        Dim output As New StringWriter
        Dim console = System.Console.Out
        System.Console.SetOut(output)
        Try
            CPUTest()
        Finally
            System.Console.SetOut(console)
        End Try
        Assert.Contains("Name:Intel(R) Core(TM) i7-6700 CPU @ 3.40GHz", output.ToString())
        Assert.Contains("ProcessorID:BFEBFBFF000506E3", output.ToString())
        Assert.Matches("Temp Key:\w+", output.ToString())
        Assert.Matches("Perm Key:\w+", output.ToString())
    End Sub
End Class
