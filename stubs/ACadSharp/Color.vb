' Stand-in for ACadSharp's Color: an AutoCAD colour index (0 ByBlock, 1-255, 256 ByLayer) or a
' true colour, with R, G and B taken from the AutoCAD colour index table for index colours.
Namespace ACadSharp

    Public Structure Color
        Public Shared ReadOnly ByLayer As New Color(256S)

        ' Grey levels of indexes 250 to 255, and the value of each shade pair in the hue rows.
        Private Shared ReadOnly Greys As Integer() = {51, 91, 132, 173, 214, 255}
        Private Shared ReadOnly Shades As Double() = {1.0, 0.65, 0.5, 0.3, 0.15}

        ''' <summary>-1 for a true colour.</summary>
        Public ReadOnly Property Index As Short
        Public ReadOnly Property R As Byte
        Public ReadOnly Property G As Byte
        Public ReadOnly Property B As Byte

        Public Sub New(index As Short)
            Me.Index = index
            Dim rgb As Integer = IndexToRgb(index)
            R = CByte(rgb >> 16)
            G = CByte((rgb >> 8) And &HFF)
            B = CByte(rgb And &HFF)
        End Sub

        Public Sub New(r As Byte, g As Byte, b As Byte)
            Index = -1
            Me.R = r
            Me.G = g
            Me.B = b
        End Sub

        Public ReadOnly Property IsByLayer As Boolean
            Get
                Return Index = 256
            End Get
        End Property

        Public ReadOnly Property IsByBlock As Boolean
            Get
                Return Index = 0
            End Get
        End Property

        ''' <summary>Indexes 10 to 249 hold 24 hues 15° apart, ten shades each: even indexes full
        ''' saturation, odd ones half, at the values in Shades.</summary>
        Private Shared Function IndexToRgb(index As Integer) As Integer
            Select Case index
                Case 1 : Return &HFF0000
                Case 2 : Return &HFFFF00
                Case 3 : Return &HFF00
                Case 4 : Return &HFFFF
                Case 5 : Return &HFF
                Case 6 : Return &HFF00FF
                Case 7 : Return &HFFFFFF
                Case 8 : Return &H808080
                Case 9 : Return &HC0C0C0
                Case 250 To 255 : Return Greys(index - 250) * &H10101
                Case 10 To 249
                    Dim hue As Double = (index \ 10 - 1) * 15 / 60.0
                    Dim high As Double = 255 * Shades((index Mod 10) \ 2)
                    Dim low As Double = If(index Mod 2 = 0, 0.0, high / 2)
                    Dim sector As Integer = CInt(Math.Floor(hue))
                    Dim rising As Double = low + (high - low) * (hue - sector)
                    Dim falling As Double = high - (high - low) * (hue - sector)
                    Dim rgb As Double() = {
                        {high, falling, low, low, rising, high}(sector),
                        {rising, high, high, falling, low, low}(sector),
                        {low, low, rising, high, high, falling}(sector)}
                    Return CInt(Math.Floor(rgb(0))) << 16 Or CInt(Math.Floor(rgb(1))) << 8 Or CInt(Math.Floor(rgb(2)))
                Case Else : Return 0
            End Select
        End Function
    End Structure

End Namespace
