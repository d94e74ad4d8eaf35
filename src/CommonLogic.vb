Imports System.Text

Public Module CommonLogic

    ''' <summary>
    ''' Each two-digit hex pair becomes one character, and an odd trailing digit is ignored; for
    ''' example, "4142" gives "AB". Non-hex text throws.
    ''' </summary>
    Public Function HexToASCII(hex As String) As String

        Dim resultBuilder As New StringBuilder(hex.Length \ 2)

        For i As Integer = 0 To hex.Length - 2 Step 2
            resultBuilder.Append(Chr(Convert.ToByte(hex.Substring(i, 2), 16)))
        Next

        Return resultBuilder.ToString

    End Function

    Public Function HexStringToByteArray(s As String) As Byte()
        ' Spaces are stripped first, so "0A 1B" gives {10, 27}.
        s = s.Replace(" ", "")
        If (s.Length And 1) = 1 Then Throw New FormatException("Odd string length when even string length is required.")
        Dim resultLength As Integer = s.Length \ 2
        Dim result(resultLength - 1) As Byte
        For i As Integer = 0 To resultLength - 1
            result(i) = Convert.ToByte(s.Substring(i * 2, 2), 16)
        Next
        Return result
    End Function

    ''' <summary>
    ''' finds the hex value of the sum of the data between the offset specified
    ''' </summary>
    ''' <param name="sT">hex string in byte format: "FF 01 CC"</param>
    ''' <param name="startHex">hex start character "00"</param>
    ''' <param name="endHex">hex end character, non-inclusive, "DF" would end at the second last bit</param>
    Public Function GetChecksum(ByVal sT As String, ByVal startHex As String, ByVal endHex As String) As String
        Dim i As Integer
        Dim tVal As Integer
        Dim holdSum As Integer = 0
        Dim holdSumHex As String
        sT = sT.Replace(" ", "")
        For i = Convert.ToInt16(startHex, 16) To Convert.ToInt16(endHex, 16) - 1
            tVal = Convert.ToInt16(sT.Substring(i * 2, 2), 16)
            holdSum = holdSum + tVal
        Next i
        holdSumHex = Hex(holdSum)
        GetChecksum = "00" + holdSumHex
        GetChecksum = GetChecksum.Substring(holdSumHex.Length, 2)
    End Function


End Module
