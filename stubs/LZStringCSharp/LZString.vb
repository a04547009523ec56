' Stand-in for the LZStringCSharp package, which NuGet does not serve here: a decompressor of
' LZ-string's URI-safe encoding, written from the algorithm, with only the member FrmBr calls.
Imports System.Collections.Generic
Imports System.Text

Public Class LZString
    Private Const KeyStrUriSafe As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+-$"

    ''' <summary>
    ''' Returns the text that compressToEncodedURIComponent compressed: "" for Nothing, Nothing for
    ''' "" or for data that is not valid.
    ''' </summary>
    Public Shared Function DecompressFromEncodedURIComponent(ByVal input As String) As String
        If input Is Nothing Then Return ""
        If input = "" Then Return Nothing
        input = input.Replace(" ", "+")
        Dim values(input.Length - 1) As Integer
        For i As Integer = 0 To input.Length - 1
            values(i) = KeyStrUriSafe.IndexOf(input(i))
            If values(i) < 0 Then Return Nothing
        Next
        Return Decompress(values)
    End Function

    ' Each character carries 6 bits, read from the highest; values are read lowest bit first.
    Private Shared Function Decompress(ByVal values() As Integer) As String
        Dim val As Integer = values(0)
        Dim position As Integer = 32
        Dim index As Integer = 1
        Dim exhausted As Boolean = False

        Dim readBits = Function(count As Integer) As Integer
                           Dim bits As Integer = 0
                           For power As Integer = 0 To count - 1
                               If (val And position) <> 0 Then bits = bits Or (1 << power)
                               position >>= 1
                               If position = 0 Then
                                   position = 32
                                   If index < values.Length Then
                                       val = values(index)
                                   Else
                                       val = 0
                                       exhausted = True
                                   End If
                                   index += 1
                               End If
                           Next
                           Return bits
                       End Function

        Dim dictionary As New List(Of String) From {"0", "1", "2"}
        Dim enlargeIn As Integer = 4
        Dim numBits As Integer = 3
        Dim entry As String
        Dim w As String
        Dim result As New StringBuilder

        Select Case readBits(2)
            Case 0 : w = ChrW(readBits(8))
            Case 1 : w = ChrW(readBits(16))
            Case Else : Return ""
        End Select
        dictionary.Add(w)
        result.Append(w)

        Do
            If exhausted Then Return ""
            Dim c As Integer = readBits(numBits)
            Select Case c
                Case 0, 1
                    dictionary.Add(ChrW(readBits(If(c = 0, 8, 16))))
                    c = dictionary.Count - 1
                    enlargeIn -= 1
                Case 2
                    Return result.ToString()
            End Select
            If enlargeIn = 0 Then
                enlargeIn = 1 << numBits
                numBits += 1
            End If

            If c < dictionary.Count Then
                entry = dictionary(c)
            ElseIf c = dictionary.Count Then
                entry = w & w(0)
            Else
                Return Nothing
            End If
            result.Append(entry)
            dictionary.Add(w & entry(0))
            enlargeIn -= 1
            w = entry
            If enlargeIn = 0 Then
                enlargeIn = 1 << numBits
                numBits += 1
            End If
        Loop
    End Function
End Class
