''' <summary>
''' Builds machine-bound product keys from hardware identifiers read through WMI. CreateProductKey
''' takes the first processor's ProcessorId and a number derived from its manufacturer, width,
''' family and clock. It joins these with the baseboard product and serial, trims the result to 12
''' characters and passes it through CreateKey. CreateRegisterKey scrambles such a key a second
''' time, and IsGoodKey checks a typed key against a freshly built one. CPUTest prints processor
''' properties and sample keys, and SimpleCrypt shifts each character's code.
''' </summary>
Module modRegister
    Const VALID_CHARACTERS As String = "0123456789ABCDEFGHJKLMNPQRSTUVWXYZ"
    Const DEFAULT_FORMAT As String = "&&&&&-&&&&&"

    Function CreateProductKey() As String
        Dim objMOS As System.Management.ManagementObject
        Dim objMOC As System.Management.ManagementObjectCollection
        Dim cMgmt As System.Management.ManagementClass
        Dim sTmp As String
        Dim sprocessorType As String
        Dim oFam As System.UInt16
        Dim sHash As UInt32

        'Retieve the CPU seriial number
        cMgmt = New System.Management.ManagementClass("Win32_Processor")
        objMOC = cMgmt.GetInstances()
        sTmp = ""

        For Each objMOS In objMOC
            ' Only the first processor instance is used; later sockets are skipped once sTmp is
            ' set.
            If sTmp = "" Then
                sTmp = objMOS.Properties("ProcessorId").Value
                sprocessorType = objMOS.Properties("Manufacturer").Value
                oFam = objMOS.Properties("Family").Value
                ' The product of the manufacturer's first letter code and three numeric properties
                ' becomes the hash string that CreateKey cycles through.
                sHash = (Asc(Left(sprocessorType, 1)) * objMOS.Properties("Datawidth").Value * oFam * objMOS.Properties("MaxClockSpeed").Value)
            End If
        Next objMOS

        'get the Baseboard Serial
        cMgmt = New System.Management.ManagementClass("Win32_BaseBoard")
        objMOC = cMgmt.GetInstances()
        Dim sBaseBoardserial As String
        ' With several boards, the last one enumerated wins, each time prefixed by the processor
        ' id.
        For Each objMOS In objMOC
            sBaseBoardserial = sTmp & objMOS.Properties("Product").Value & objMOS.Properties("SerialNumber").Value
        Next

        sBaseBoardserial = modGlobals.RemoveBadChars(sBaseBoardserial)
        ' Keeps the last 12 characters, or the whole string if it is shorter, which fixes the key
        ' length at 12.
        sBaseBoardserial = Microsoft.VisualBasic.Right(sBaseBoardserial, 12)

        'create the temporary key.
        Dim key As String

        ' sHash is passed as its decimal digits, since CreateKey takes the hash as a String.
        key = CreateKey(sBaseBoardserial, sHash, DEFAULT_FORMAT, VALID_CHARACTERS)


        Return key
    End Function

    Function CreateKey(ByVal processorID As String, ByVal hash As String, Optional ByVal sFormat As String = DEFAULT_FORMAT, Optional ByVal ValidCharacters As String = VALID_CHARACTERS) As String
        Dim c As Integer
        Dim i As String
        Dim Temp As String
        Dim Index As Integer
        Dim szKey As String

        ' The output has one character per input character, and the hash characters are reused
        ' cyclically; an empty hash makes the Mod divide by zero and throw.
        For c = 1 To processorID.Length
            Temp = Mid(processorID, c, 1)
            ' Takes hash position (c Mod length)+1, so it starts at the second character and
            ' wraps; for hash "AB", c=1 picks "B".
            i = Mid(hash, c Mod Len(hash) + 1, 1)
            ' With "B" (66) and a 12-character input at c=1: (66*1*12+1) Mod 34 + 1 = 793 Mod 34 +
            ' 1 = 12.
            Index = (Asc(i) * c * Len(processorID) + 1) Mod Len(ValidCharacters) + 1
            Temp = Chr(Asc(Temp) Xor Index)
            ' Same formula, but scaled by the hash length; for hash "AB" at c=1 it gives 133 Mod
            ' 34 + 1 = 32.
            Index = (Asc(i) * c * Len(hash) + 1) Mod Len(ValidCharacters) + 1
            Temp = Chr(Asc(Temp) Xor Index)
            ' Removing the hash character's bits with a final XOR, then reducing Mod 34, picks the
            ' output letter, so the result uses only ValidCharacters.
            szKey = szKey & Mid(ValidCharacters, (Asc(Temp) Xor Asc(i)) Mod Len(ValidCharacters) + 1, 1)
        Next

        Return szKey
    End Function

    Function CreateRegisterKey(ByVal key As String, Optional ByVal sFormat As String = DEFAULT_FORMAT, Optional ByVal ValidCharacters As String = VALID_CHARACTERS) As String
        'in: a 5-5 key
        'out: the registration key
        key = key.ToUpper
        Dim c As Integer
        Dim i As String
        Dim Temp As String
        Dim Index As Integer
        Dim szKey As String

        For c = 1 To key.Length
            Temp = Mid(key, c, 1)
            ' The key itself, reversed, supplies the mixing character, so the output depends on
            ' the key alone; a dash is scrambled like any other character.
            i = Mid(StrReverse(key), c Mod Len(key) + 1, 1)
            Index = (Asc(i) * c * Len(key) + 1) Mod Len(ValidCharacters) + 1
            Temp = Chr(Asc(Temp) Xor Index)
            szKey = szKey & Mid(ValidCharacters, (Asc(Temp) Xor Asc(i)) Mod Len(ValidCharacters) + 1, 1)
        Next

        Return szKey
    End Function

    Private Function CountAmpersands(ByVal Format As String) As Integer
        Dim i As Integer
        Dim Total As Integer


        Total = 0
        ' For DEFAULT_FORMAT this counts 10.
        For i = 1 To Len(Format)
            If Mid(Format, i, 1) = "&" Then
                Total = Total + 1
            End If
        Next i

        Return Total
    End Function

    Public Function IsGoodKey(ByVal ApplicationKey As String, ByVal UserName As String, ByVal Key As String, Optional ByVal sFormat As String = DEFAULT_FORMAT, Optional ByVal ValidCharacters As String = VALID_CHARACTERS) As Boolean
        ' The user name takes the hash role; the comparison ignores case and surrounding spaces.
        If LCase(Trim(Key)) = LCase(CreateKey(ApplicationKey, UserName, sFormat, ValidCharacters)) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub CPUTest()


        'Retieve the CPU seriial number
        Dim cMgmt As System.Management.ManagementClass

        'testing
        Dim strAddress As String

        Dim interfaces() As System.Net.NetworkInformation.NetworkInterface = _
    System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

        ' An empty interface list makes this index throw; after the loop strAddress holds the last
        ' interface's address.
        strAddress = interfaces(0).GetPhysicalAddress.ToString

        For i As Integer = 0 To interfaces.Length - 1
            strAddress = interfaces(i).GetPhysicalAddress.ToString
        Next

        cMgmt = New System.Management.ManagementClass("Win32_Processor")
        Dim objMOS As System.Management.ManagementObject
        Dim objMOC As System.Management.ManagementObjectCollection = cMgmt.GetInstances()
        Dim sTmp As String = ""
        Dim sprocessorType As String
        Dim oFam As System.UInt16

        For Each objMOS In objMOC
            If sTmp = "" Then
                sTmp = objMOS.Properties("ProcessorId").Value
                sprocessorType = objMOS.Properties("Manufacturer").Value
                oFam = objMOS.Properties("Family").Value
                Console.WriteLine("Name:" & objMOS.Properties("Name").Value)
                Console.WriteLine("ProcessorID:" & objMOS.Properties("ProcessorId").Value)
                Console.WriteLine("UniqueID:" & objMOS.Properties("UniqueId").Value)
                Console.WriteLine("ProcessorType:" & objMOS.Properties("ProcessorType").Value)
                Console.WriteLine("Family:" & objMOS.Properties("Family").Value)
                Console.WriteLine("OtherFamilyDescription:" & objMOS.Properties("OtherFamilyDescription").Value)
                Console.WriteLine("Manufacturer:" & objMOS.Properties("Manufacturer").Value)
                Console.WriteLine("AddressWidth:" & objMOS.Properties("AddressWidth").Value)
                Console.WriteLine("Architecture:" & objMOS.Properties("Architecture").Value)
                Console.WriteLine("MaxClockSpeed:" & objMOS.Properties("MaxClockSpeed").Value)
                Console.WriteLine("DeviceID:" & objMOS.Properties("DeviceID").Value)
                Console.WriteLine("InstallDate:" & objMOS.Properties("InstallDate").Value)
            End If
        Next objMOS

        Dim key As String

        key = CreateKey(sTmp, sprocessorType, DEFAULT_FORMAT, VALID_CHARACTERS)
        Console.WriteLine("Temp Key:" & key)
        ' A fixed processor id with the local manufacturer shows the temporary and permanent forms
        ' of one key.
        key = CreateKey("BFEBFBFF00000F48", sprocessorType, DEFAULT_FORMAT, VALID_CHARACTERS)
        Console.WriteLine("Temp Key:" & key)
        key = CreateRegisterKey(key, DEFAULT_FORMAT, VALID_CHARACTERS)
        Console.WriteLine("Perm Key:" & key)

        key = CreateKey("178BFBFF00200F31", "AuthenticAMD", DEFAULT_FORMAT, VALID_CHARACTERS)
        Console.WriteLine("Temp Key:" & key)
        key = CreateRegisterKey(key, DEFAULT_FORMAT, VALID_CHARACTERS)
        Console.WriteLine("Perm Key:" & key)

        Return
    End Sub

    Public Function SimpleCrypt(ByVal Text As String) As String
        Dim c As Integer
        Dim i As Integer
        Dim Temp As String

        For i = 1 To Len(Text)
            c = Asc(Mid(Text, i, 1))

            'Rotate low bit and add/sub simplecrypt
            If c < 128 Then
                ' Mod binds tighter than +, so this is c+128+(i Mod 37); "A" (65) at position 1
                ' becomes code 194.
                Temp = CInt(c + 128 + i Mod 37)
            Else
                If c > 128 Then
                    ' Codes above 128 are moved down by the same position-based amount, which
                    ' undoes the shift above.
                    Temp = CInt(c - 128 - i Mod 37)
                End If
            End If

            Mid(Text, i, 1) = Chr(Temp)
        Next i

        Return Text

    End Function

End Module
