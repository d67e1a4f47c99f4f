' Holds shared folder paths, song and trial counters and flags, plus helpers for cleaning strings,
' checking registration, parsing dates and reading a file backward. The path fields are set when
' the module first initializes. The counters and most flags are not assigned here. The line reader
' returns one line per call, ending before a byte position the caller supplies.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Array
Imports Microsoft.Win32
Imports System.IO

Module modGlobals

    ''' <summary>
    ''' Uses the working directory at the moment the module initializes, which need not be the
    ''' executable's folder.
    ''' </summary>
    Public DIR_Application As String = Environment.CurrentDirectory & "\"
    ''' <summary>
    ''' Ends with a backslash so file names can be appended directly; DIR_History has none.
    ''' </summary>
    Public DIR_Working As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\galriDor\"
    Public DIR_History As String = Environment.GetFolderPath(Environment.SpecialFolder.History)
    Public DIR_Songs As String
    Public num_songs As UInt32
    Public blnTrial_version As Boolean
    Public blnTrial_Limit As Boolean
    Public daily_trial_songs_left As UInt32
    Public daily_trial_songs_used As UInt32
    Public blnShowCommericals As Boolean = True

    Public Function RemoveBadChars(ByVal sStr As String) As String

        Dim sTemp As String

        ' Strips dots, underscores and characters Windows forbids in file names, so "a.b:c"
        ' becomes "abc".
        sTemp = sStr.Replace(".", "")
        sTemp = sTemp.Replace("_", "")
        sTemp = sTemp.Replace("<", "")
        sTemp = sTemp.Replace(">", "")
        sTemp = sTemp.Replace(":", "")
        sTemp = sTemp.Replace("/", "")
        sTemp = sTemp.Replace("\", "")
        sTemp = sTemp.Replace("|", "")
        sTemp = sTemp.Replace("?", "")
        sTemp = sTemp.Replace("*", "")
        sTemp = sTemp.Replace("""", "")

        Return sTemp

    End Function

    Public Function pufIsRegistered() As Boolean

        Dim so As String = ""
        Dim produkt As String
        Dim regCode As String

        produkt = CreateProductKey()
        regCode = CreateRegisterKey(produkt, "&&&&&-&&&&&", "0123456789ABCDEFGHJKLMNPQRSTUVWXYZ")
        so = SimpleCrypt(My.Settings.key.ToString)

        ' Only an exact match between the transformed stored key and the generated code counts as
        ' registered.
        If (so = regCode) Then
            pufIsRegistered = True
        Else
            pufIsRegistered = False
        End If

    End Function


    Public Function ConvertToDate(ByVal datestring As String) As Date

        Dim formats_array() As String = New String(1) {"yyyy-MM-dd", "yyyy-M-dd"}

        ' Nothing also equals "" in Visual Basic, so it gets the 1900 placeholder; text in neither
        ' format makes ParseExact throw.
        If Not datestring = "" Then
            Return Date.ParseExact(datestring, formats_array, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.NoCurrentDateDefault)
        Else
            Return #1/1/1900#
        End If

    End Function

    ''' <summary>
    ''' For bytes "ab\ncd" and start 5 it reads d, then c, stops at the line feed and returns "cd".
    ''' Returns "eof" below 1, Nothing if reading throws.
    ''' </summary>
    Public Function GetNextLineReversed(ByRef myFileStream As FileStream, ByVal lngStartPos As Long) As String

        Try

            Dim strNewLine As String = ""
            Dim byteNewLine(0) As Byte

            If lngStartPos < 1 Then Return "eof"

            myFileStream.Position = lngStartPos - 1

            myFileStream.Read(byteNewLine, 0, 1)

            ' Each byte becomes one character; the scan stops at a line feed or at the file's
            ' first byte, which belongs to the line when it isn't a line feed.
            Do While Not ChrW(byteNewLine(0)) = vbLf And myFileStream.Position > 1

                strNewLine = strNewLine & ChrW(byteNewLine(0))

                ' Read moved forward one byte, so going back two reaches the previous byte.
                myFileStream.Position = myFileStream.Position - 2
                myFileStream.Read(byteNewLine, 0, 1)

            Loop
            If Not ChrW(byteNewLine(0)) = vbLf Then strNewLine = strNewLine & ChrW(byteNewLine(0))

            ' Characters were gathered last to first, so reversing restores reading order.
            strNewLine = StrReverse(strNewLine)

            Return strNewLine

        Catch

        End Try

    End Function

End Module
