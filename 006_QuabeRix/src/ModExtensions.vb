' Extension methods that let a byte array call the ModTool and Arrays converters directly, as in
' bytes.ToHex or bytes.ToInt32(0, 2). Most of them pass their arguments through unchanged;
' GetString and ToInt32Rev add their own handling.
Imports System.Runtime.CompilerServices

Module ModExtensions

    <Extension()> _
   Function GetString(ByVal b() As Byte) As String
        ' Unlike ModDefine.ByteToString, this decodes as ASCII; a leading 0 or 255 still gives
        ' empty text.
        If b(0) = 0 Or b(0) = 255 Then Return String.Empty
        Return QuabeRix.ModTool.gASCII.GetString(b)
    End Function

    <Extension()> _
Function ToHex(ByVal b() As Byte) As String
        Return QuabeRix.ModTool.ByteToHex(b)
    End Function

    <Extension()> _
Function ToInt32(ByVal b() As Byte) As UInt32
        Return QuabeRix.ModTool.ByteToInt32(b)
    End Function

    <Extension()> _
    Function ToInt32(ByVal b() As Byte, ByVal iBegin As Integer, ByVal iLen As Integer) As UInt32
        Return QuabeRix.ModTool.ByteToInt32(b, iBegin, iLen)
    End Function

    <Extension()> _
    Function ToInt32Rev(ByVal b() As Byte) As UInt32
        ' Reverses a clone, so the caller's array keeps its order; {1,0,0,0} reads as 1.
        Dim bTemp = b.Clone
        Array.Reverse(bTemp)
        Return QuabeRix.ModTool.ByteToInt32(bTemp)
    End Function

    <Extension()> _
Function ToInt16(ByVal b() As Byte, ByVal iBegin As Integer) As UInt16
        Return QuabeRix.ModTool.ByteToInt16(b, iBegin)
    End Function

    <Extension()> _
    Function ToInt16(ByVal b() As Byte) As UInt16
        Return QuabeRix.ModTool.ByteToInt16(b)
    End Function

    <Extension()> _
    Function Copy(ByVal b() As Byte, ByVal iIndex As Integer, ByVal iCount As Integer) As Byte()
        Return Arrays(Of Byte).copyOfRange(b, iIndex, iCount)
    End Function

    <Extension()> _
    Function BytesEquals(ByVal b() As Byte, ByVal eb() As Byte) As Boolean
        Return Arrays(Of Byte).BytesEquals(b, eb)
    End Function


End Module
