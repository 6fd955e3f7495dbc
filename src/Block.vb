''' <summary>
''' Block holds one coloured tile from a sprite sheet of 24-pixel rows and draws it on a grid. The
''' constructor turns the colour name into the vertical offset of that colour's row. DrawSprite
''' turns grid cells into pixels and copies the tile's 24x24 region to the target.
''' </summary>
Public Class Block

    Public Col As String
    Public Width, Height, Left, Top As Integer
    Public Active As Boolean
    Public Image As Bitmap
    Public ImageAttributes As New Imaging.ImageAttributes

    Sub New(ByVal Image As Bitmap, ByVal Col As String, ByVal Active As Boolean)

        With Me

            .Image = Image
            'Defines the values of a single block
            .Left = 0
            .Width = 24
            .Height = 24
            .Col = Col
            .Active = Active

            'Chooses the correct colour
            If Col.Equals("Grey") Then
                ' Rows are 24 pixels apart. Names are matched case-sensitively, and an unlisted
                ' name leaves Top at 0, so it draws the Grey row.
                .Top = 0
            ElseIf Col.Equals("Cyan") Then
                .Top = 24
            ElseIf Col.Equals("Green") Then
                .Top = 48
            ElseIf Col.Equals("Orange") Then
                .Top = 72
            ElseIf Col.Equals("Red") Then
                .Top = 96
            ElseIf Col.Equals("White") Then
                .Top = 120
            ElseIf Col.Equals("Yellow") Then
                .Top = 144
            ElseIf Col.Equals("Purple") Then
                .Top = 168
            End If

        End With

    End Sub

    Public Sub DrawSprite(ByVal Destination As System.Drawing.Graphics, ByVal X As Integer, ByVal Y As Integer)

        'Draws the sprite on the screen
        X = 24 * X
        ' Grid cell (3, 2) lands at pixel (72, 48).
        Y = 24 * Y
        Destination.DrawImage(Image, New Rectangle(X, Y, Width, Height), Left, Top, Width, Height, GraphicsUnit.Pixel, ImageAttributes)

    End Sub

    Public Function IsActive() As Boolean

        'Finds out if the block is active
        Return Active

    End Function

End Class
