Imports DataTool

Public Class SectionDetial

    Public SectionNum As Integer
    Public Use As Boolean
    Public SectionPassword As String
    Public SectionType As Integer

    Public Function MaskPassword() As String

        ' The password needs at least 12 characters, so that index 11 exists. For example,
        ' "ABCDEF123456" becomes "A**********6".
        Return SectionPassword.Substring(0, 1) & "**********" & SectionPassword.Substring(11, 1)

    End Function

    Public Function ToEncode() As String

        Dim sbTxt As New System.Text.StringBuilder(30)

        sbTxt.Append(SectionNum)
        sbTxt.Append("|")
        ' IIf returns a boxed 1 or 0, so Use is stored as a digit that Decode compares with 1.
        sbTxt.Append(IIf(Use, 1, 0))
        sbTxt.Append("|")
        sbTxt.Append(SectionPassword)
        sbTxt.Append("|")
        sbTxt.Append(SectionType)

        ' A section with number 3, in use, password P and type 1 produces "3|1|P|1", which is then
        ' encrypted and Base64-encoded.
        Return ModMain.EncodeByte(sbTxt.ToString())
    End Function
    Public Sub Decode(sBase64 As String)
        Dim bSrc() As Byte = ModMain.DecodeByte(sBase64)
        ' Decode reverses ToEncode. A password containing "|" would shift the later fields,
        ' because the text is split on that character.
        Dim sValues() As String = System.Text.Encoding.ASCII.GetString(bSrc).Split("|"c)


        SectionNum = sValues(0).ToInt32()
        Use = sValues(1).ToInt32() = 1
        SectionPassword = sValues(2)
        SectionType = sValues(3).ToInt32()
    End Sub
End Class
