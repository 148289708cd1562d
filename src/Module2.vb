' Re-encodes a file from one text encoding to another, one chunk at a time. It also slices strings
' around the first or last match of a separator, tests text for happy or sad emoticons, and
' formats a percentage or a ratio with up to two decimals. The functions share no state.
Imports System.IO
Imports System.Text
Module Module2

    Public Function ConvertFile(ByVal sourceFile As String, _
    ByVal destinationFile As String, _
    ByVal sourceEncoding As Encoding, _
    ByVal destinationEncoding As Encoding) As Boolean

        Try

            Dim sr As New FileStream(sourceFile, FileMode.Open)
            Dim fs As New FileStream(destinationFile, FileMode.Create)

            ' The file is read in chunks of up to 65535 bytes. The decoder keeps the bytes of a
            ' character cut at a chunk border for the next chunk.
            Dim dec As Decoder = sourceEncoding.GetDecoder()
            While sr.Position < sr.Length

                Dim mbytes(65535) As Byte
                ' The count passed is the array's upper bound, so each read asks for at most 65535
                ' bytes.
                Dim readBytes As Int32 = _
                sr.Read(mbytes, 0, mbytes.GetUpperBound(0))

                If readBytes < 65535 Then
                    ReDim Preserve mbytes(readBytes)
                End If

                ' The char array is sized from the decoder's count for this chunk alone. A count
                ' of zero gives an empty array.
                Dim chars(dec.GetCharCount(mbytes, 0, readBytes) - 1) As Char
                dec.GetChars(mbytes, 0, readBytes, chars, 0)
                ' Each chunk's chars are encoded on their own and appended to the output.
                Dim convBytes() As Byte = destinationEncoding.GetBytes(chars)

                fs.Write(convBytes, 0, convBytes.Length)
            End While

            sr.Close()
            fs.Close()

        Catch ex As Exception

            ' Any exception, such as a missing source file, ends the conversion with False.
            Return False

        End Try

        Return True
    End Function

    Function AfterFirst(ByVal sData As String, ByVal sString As String) As String
        If InStr(1, sData, sString) <> 0 Then
            ' For "a=b=c" and "=", InStr is 2, so Right takes 5-2-0=3 chars, giving "b=c".
            Return Right(sData, Len(sData) - InStr(1, sData, sString) - (Len(sString) - 1))
        Else
            ' An absent separator yields an empty string here and in the three functions below.
            Return ""
        End If
    End Function

    Function BeforeFirst(ByVal sData As String, ByVal sString As String) As String
        If InStr(1, sData, sString) <> 0 Then
            ' For "a=b=c" this is Left of 1 char, giving "a".
            Return Left(sData, InStr(1, sData, sString) - 1)
        Else
            Return ""
        End If
    End Function

    Function AfterLast(ByVal sData As String, ByVal sString As String) As String
        If InStr(1, sData, sString) <> 0 Then
            ' InStrRev finds 4 for "a=b=c", so 5-4-0=1 char gives "c".
            Return Right(sData, Len(sData) - InStrRev(sData, sString) - (Len(sString) - 1))
        Else
            Return ""
        End If
    End Function

    Function BeforeLast(ByVal sData As String, ByVal sString As String) As String
        If InStr(1, sData, sString) <> 0 Then
            ' For "a=b=c" this is Left of 3 chars, giving "a=b".
            Return Left(sData, InStrRev(sData, sString) - 1)
        Else
            Return ""
        End If
    End Function

    Function CountHS(ByVal sdata As String) As Boolean

        ' True if any listed happy emoticon appears anywhere in the text.
        If InStr(sdata, ":)") > 0 OrElse _
       InStr(sdata, ":-)") > 0 OrElse _
       InStr(sdata, ":-]") > 0 OrElse _
       InStr(sdata, ":]") > 0 OrElse _
       InStr(sdata, "=]") > 0 OrElse _
       InStr(sdata, "=)") > 0 OrElse _
       InStr(sdata, "=D") > 0 OrElse _
       InStr(sdata, ":-D") > 0 OrElse _
       InStr(sdata, ":D") > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    Function CountSS(ByVal sdata As String) As Boolean

        ' True if any listed sad emoticon appears anywhere in the text.
        If InStr(sdata, ":(") > 0 OrElse _
  InStr(sdata, ":-(") > 0 OrElse _
  InStr(sdata, ":-[") > 0 OrElse _
  InStr(sdata, ":[") > 0 OrElse _
  InStr(sdata, "=[") > 0 OrElse _
  InStr(sdata, "=(") > 0 OrElse _
  InStr(sdata, ":'(") > 0 OrElse _
  InStr(sdata, "='(") > 0 OrElse _
  InStr(sdata, ":'-(") > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    Function PercentOf(ByVal value As Long, ByVal maxvalue As Long) As String
        Try

            ' Delta is one percent of maxvalue. For 25 of 200, Delta is 2 and the result is
            ' "12.5". A maxvalue of 0 throws and returns "0".
            Dim Delta As Decimal = maxvalue / 100
            Dim Tal As Decimal = value
            Return Format((Tal / Delta), "####0.##")

        Catch ex As Exception
            Return 0
        End Try
    End Function

    Function GennemsnitOf(ByVal Ord As Long, ByVal linier As Long) As String
        Try

            Dim Tal As Decimal = Ord
            Dim Tal1 As Decimal = linier

            ' For 10 and 4 this gives "2.5". A linier of 0 throws, and the function returns "0".
            Return Format((Tal / Tal1), "####0.##")

        Catch ex As Exception
            Return 0
        End Try
    End Function

End Module
