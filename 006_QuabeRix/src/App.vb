' Provides a round coloured status indicator panel and a card-range record that holds a begin and
' an end card number, each in an 8-byte array. A record can be built from one number, from a
' range, or from a range and a type. It serializes to 17 bytes (begin, end, type) or to 16 bytes
' without the type. Records sort by their begin bytes, then their end bytes.
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Windows.Forms

Public Class StatePanel
    Inherits Panel

    Dim mColor As Color
    Sub New()
        Me.BackColor = Color.Transparent
        mColor = Color.Red
    End Sub
    Sub SetColor(ByVal oColor As Color)
        mColor = oColor
        ' Paints at once through CreateGraphics rather than waiting for a paint event, so passing
        ' Nothing is fine because the argument is never read.
        OnPaint(Nothing)
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = Me.CreateGraphics()
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.InterpolationMode = Drawing2D.InterpolationMode.High

        Dim b As New SolidBrush(mColor)
        ' Only the width sets the ellipse size, so the circle fits only when the panel is at least
        ' as tall as it is wide.
        Dim w As Integer = Me.Size.Width - 1
        Try
            g.FillEllipse(b, New Rectangle(0, 0, w, w))
        Catch ex As Exception

        End Try
        g.Dispose()
        b.Dispose()
    End Sub

End Class

Namespace SafeHouse
Public Class SafeHouseCard
    Inherits Card
    Implements IComparer(Of Card)
    Private mEndCard() As Byte
    Private mBeginCard() As Byte
    Public Property EndCard() As UInteger
        Get
            Return ByteToInt32(mEndCard, 4, 4)
        End Get
        Set(ByVal value As UInteger)
            Dim bData() As Byte
            bData = Int32ToByte(value)
            ' The whole 8-byte buffer is zeroed and the value goes into bytes 4 to 7, so bytes 0
            ' to 3 stay zero; the getter reads back the same four bytes.
            Array.Clear(mEndCard, 0, 8)
            Array.Copy(bData, 0, mEndCard, 4, 4)
        End Set
    End Property
    Public Property BeginCard() As UInteger
        Get
            Return ByteToInt32(mBeginCard, 4, 4)
        End Get
        Set(ByVal value As UInteger)
            Dim bData() As Byte
            bData = Int32ToByte(value)
            Array.Clear(mBeginCard, 0, 8)
            Array.Copy(bData, 0, mBeginCard, 4, 4)
        End Set
    End Property
    Public Property EndCardBytes() As Byte()
        Get
            Return mEndCard.Clone
        End Get
        Set(ByVal value() As Byte)
            ' Arrays of any length other than 8 are ignored without error, and the stored bytes
            ' stay unchanged.
            If value.Length <> 8 Then
                Exit Property
            End If
            Array.Copy(value, mEndCard, 8)
        End Set
    End Property
    Public Property BeginCardBytes() As Byte()
        Get
            Return mBeginCard.Clone
        End Get
        Set(ByVal value() As Byte)
            If value.Length <> 8 Then
                Exit Property
            End If
            Array.Copy(value, mBeginCard, 8)
        End Set
    End Property

    Public Shadows Enum eCardType As Integer
        eCard = 1
        eBlacklist = 2
        eLose = 3
    End Enum
    Sub New(ByVal iBeginCard As UInteger, ByVal iEndCard As UInteger, iType As eCardType)
        IniCard()
        BeginCard = iBeginCard
        EndCard = iEndCard
        mCardType = iType
    End Sub

    Sub New(ByVal iBeginCard As UInteger, ByVal iEndCard As UInteger)
        IniCard()
        BeginCard = iBeginCard
        EndCard = iEndCard
    End Sub

    Sub New(ByVal iCard As UInteger)
        IniCard()
        BeginCard = iCard
        EndCard = iCard
    End Sub

    ''' <summary>
    ''' Must run before the BeginCard and EndCard setters, which copy into these 8-byte arrays
    ''' (ReDim 7 gives indexes 0 to 7).
    ''' </summary>
    Private Sub IniCard()
        mCard = 0
        ReDim mEndCard(7)
        ReDim mBeginCard(7)
        mCardType = Card.eCardType.eBlacklist
    End Sub

    Sub New()
        IniCard()
    End Sub


    Public Shadows Function GetBytes() As Byte()
        ' Gives 17 bytes: 0 to 7 begin, 8 to 15 end, 16 the type.
        Dim b(16) As Byte
        Array.Copy(mBeginCard, b, 8)
        Array.Copy(mEndCard, 0, b, 8, 8)
        b(16) = CByte(mCardType)
        Return b
    End Function

    Public Function GetBytesOnCard() As Byte()
        Dim b(15) As Byte
        Array.Copy(mBeginCard, b, 8)
        Array.Copy(mEndCard, 0, b, 8, 8)
        Return b
    End Function

    ''' <summary>
    ''' Needs at least 17 bytes in the same layout that GetBytes writes, and the existing arrays are
    ''' replaced.
    ''' </summary>
    Public Shadows Sub SetBytes(ByVal bData() As Byte)
        mBeginCard = copyOfRange(bData, 0, 8)
        mEndCard = copyOfRange(bData, 8, 8)
        mCardType = bData(16)
    End Sub

    ''' <summary>
    ''' A Nothing argument sorts before this record; any other argument must be a SafeHouseCard for
    ''' the cast to succeed.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal other As Card) As Integer
        If other Is Nothing Then
            Return 1
        End If

        Dim iOther As SafeHouseCard = other
        Dim i As Int16

        i = ByteArrayCompareTo(mBeginCard, iOther.mBeginCard)
        If i = 0 Then
            Return ByteArrayCompareTo(mEndCard, iOther.mEndCard)
        Else
            Return i
        End If
    End Function

    ''' <summary>
    ''' A shorter array sorts first; otherwise the first differing byte decides. For example,
    ''' {0,0,0,0,0,0,1,0} against {0,0,0,0,0,0,0,255} differs at index 6, and 1 &gt; 0 gives a
    ''' positive result.
    ''' </summary>
    Public Shared Function ByteArrayCompareTo(ByVal bSur() As Byte, ByVal bTarget() As Byte) As Integer
        Dim i As Integer
        If bSur.Length <> bTarget.Length Then
            Return bSur.Length.CompareTo(bTarget.Length)
        End If
        For i = 0 To bSur.Length - 1
            If bSur(i).CompareTo(bTarget(i)) <> 0 Then
                Return bSur(i).CompareTo(bTarget(i))
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Uses x's CompareTo, so x must be a SafeHouseCard.
    ''' </summary>
    Public Function Compare(ByVal x As Card, ByVal y As Card) As Integer Implements IComparer(Of Card).Compare
        Dim iCard As SafeHouseCard
        iCard = x
        Return iCard.CompareTo(y)
    End Function
End Class
End Namespace
