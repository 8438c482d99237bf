Imports System.Drawing.Text

''' <summary>
''' Draws a teletext (videotex) page with its serial attributes, block mosaics, double sizes,
''' flash, conceal and national option character sets.
''' </summary>
Public Class TeletextRenderer

    Public Structure CharacterProperties
        Public foregroundColor As Color
    End Structure

    Public charactersperLine As Integer
    Public rowsPerScreen As Integer
    Public cursorXoffset As Integer
    Public cursorYoffset As Integer
    ''' <summary>
    ''' The cell size for each font size. Example: font size 16 gives cells 12 wide and 20 high.
    ''' </summary>
    Public fontSizes(30) As Size

    Private ReadOnly colours() As Color = {Color.Black, Color.Red, Color.Lime, Color.Yellow, Color.Blue, Color.Magenta, Color.Cyan, Color.White}
    ' Each national option set replaces the characters of NATIONAL_POSITIONS, in that order.
    Private Const NATIONAL_POSITIONS As String = "#$@[\]^_`{|}~"
    Private ReadOnly nationalOptions() As String = {
        "£$@←½→↑#—¼‖¾÷",
        "#$§ÄÖÜ^_°äöüß",
        "#¤ÉÄÖÅÜ_éäöåü",
        "£$é°ç→↑#ùàòèì",
        "éïàëêùî#èâôûç",
        "ç$¡áéíóú¿üñèà",
        "#ůčťžýířéáěúš"}
    Private ownFont As Font

    Public Sub New()
        Dim loop1 As Integer
        For loop1 = 0 To 30
            fontSizes(loop1) = New Size(loop1 * 3 \ 4, loop1 * 5 \ 4)
        Next loop1
    End Sub

    ''' <summary>
    ''' A page without rows has no characters per line. The viewdata screen has 24 rows, teletext 25.
    ''' </summary>
    Public Sub UpdateWidthParameters(ByVal pp As FormMain.PageProperties, ByVal border As Integer, ByVal viewdata As Boolean)
        If pp.row Is Nothing Then charactersperLine = 0 Else charactersperLine = 40
        If viewdata Then rowsPerScreen = 24 Else rowsPerScreen = 25
        cursorXoffset = border
        cursorYoffset = border
    End Sub

    ''' <summary>
    ''' blinkStatus 0 is a still picture with flashing characters shown; in the live phases 1, 2
    ''' and 4 they show and in 8, 16 and 32 they hide. The Tag of the bitmap holds the
    ''' CharacterProperties of each cell, indexed (column, row). Font Nothing is the own
    ''' monospace font.
    ''' </summary>
    Public Function GenerateBitmap(ByVal pp As FormMain.PageProperties, ByVal fontSize As Integer, ByVal charSet As Integer, ByVal reserved As Boolean, ByVal blinkStatus As Integer, ByVal showHidden As Boolean, ByVal showControlCodes As Boolean, ByVal border As Integer, ByVal reserved2 As Boolean, ByVal font As Font, ByVal viewdata As Boolean) As Bitmap
        UpdateWidthParameters(pp, border, viewdata)
        If charactersperLine = 0 Then Return Nothing
        Dim w As Integer = fontSizes(fontSize).Width
        Dim h As Integer = fontSizes(fontSize).Height
        Dim bm As New Bitmap(w * charactersperLine + 2 * border, h * rowsPerScreen + 2 * border)
        Dim props(charactersperLine - 1, rowsPerScreen - 1) As CharacterProperties
        Dim g As Graphics = Graphics.FromImage(bm)
        g.Clear(Color.Black)
        g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
        If font Is Nothing Then
            If ownFont Is Nothing OrElse ownFont.Size <> fontSize Then ownFont = New Font(FontFamily.GenericMonospace, fontSize, GraphicsUnit.Pixel)
            font = ownFont
        End If
        Dim format As New StringFormat(StringFormatFlags.NoWrap) With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
        Dim codeFont As New Font(FontFamily.GenericSansSerif, Math.Max(h \ 2, 1), GraphicsUnit.Pixel)
        Dim cell As New Bitmap(w, h)
        Dim cellGraphics As Graphics = Graphics.FromImage(cell)
        cellGraphics.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
        Dim cellBrushes() As SolidBrush = colours.Select(Function(c) New SolidBrush(c)).ToArray()
        Dim loop1 As Integer
        Dim loop2 As Integer
        Dim coveredRow As Boolean = False
        For loop2 = 0 To rowsPerScreen - 1
            ' The row below a double height row is covered by it and not drawn.
            If coveredRow Then
                For loop1 = 0 To charactersperLine - 1
                    props(loop1, loop2) = props(loop1, loop2 - 1)
                Next loop1
                coveredRow = False
                Continue For
            End If
            Dim line As String = If(pp.row(loop2), "").PadRight(charactersperLine)
            Dim doubleRow As Boolean = False
            For loop1 = 0 To charactersperLine - 1
                If (AscW(line(loop1)) And 127) = 13 Or (AscW(line(loop1)) And 127) = 15 Then doubleRow = True
            Next loop1
            ' Each row starts white, alphanumeric, black background, steady, normal size,
            ' contiguous, released and revealed.
            Dim fg As Integer = 7
            Dim bg As Integer = 0
            Dim mosaic As Boolean = False
            Dim separated As Boolean = False
            Dim hold As Boolean = False
            Dim flash As Boolean = False
            Dim conceal As Boolean = False
            Dim size As Integer = 12
            Dim heldCode As Integer = 32
            Dim heldSeparated As Boolean = False
            Dim covered As Boolean = False
            For loop1 = 0 To charactersperLine - 1
                Dim code As Integer = AscW(line(loop1)) And 127
                ' Set-at attributes apply to their own cell.
                Select Case code
                    Case 9
                        flash = False
                    Case 12
                        If size <> 12 Then heldCode = 32
                        size = 12
                    Case 24
                        conceal = True
                    Case 25
                        separated = False
                    Case 26
                        separated = True
                    Case 28
                        bg = 0
                    Case 29
                        bg = fg
                    Case 30
                        hold = True
                End Select
                ' An attribute cell shows a space, or the held mosaic while hold is on.
                Dim showCode As Integer = code
                Dim showMosaic As Boolean = mosaic And (code < 64 Or code >= 96)
                Dim showSeparated As Boolean = separated
                If code < 32 Then
                    showCode = 32
                    If hold And mosaic Then
                        showCode = heldCode
                        showSeparated = heldSeparated
                    End If
                ElseIf showMosaic Then
                    heldCode = code
                    heldSeparated = separated
                End If
                props(loop1, loop2).foregroundColor = colours(fg)
                If covered Then
                    ' The cell is covered by the double width character before it.
                    covered = False
                Else
                    Dim x As Integer = border + loop1 * w
                    Dim y As Integer = border + loop2 * h
                    Dim cw As Integer = w
                    Dim ch As Integer = h
                    If size = 14 Or size = 15 Then
                        cw = 2 * w
                        covered = True
                    End If
                    If size = 13 Or size = 15 Then ch = 2 * h
                    g.FillRectangle(cellBrushes(bg), x, y, cw, If(doubleRow, 2 * h, h))
                    Dim visible As Boolean = Not (flash And blinkStatus >= 8) And Not (conceal And Not showHidden)
                    If visible And showMosaic Then
                        DrawMosaic(g, showCode, showSeparated, cellBrushes(fg), x, y, cw, ch)
                    ElseIf visible And showCode = 127 Then
                        g.FillRectangle(cellBrushes(fg), x, y, cw, ch)
                    ElseIf visible And showCode > 32 Then
                        Dim c As String = ChrW(showCode)
                        If NATIONAL_POSITIONS.Contains(c) And charSet >= 0 And charSet <= 6 Then c = nationalOptions(charSet)(NATIONAL_POSITIONS.IndexOf(c))
                        If cw = w And ch = h Then
                            g.DrawString(c, font, cellBrushes(fg), New RectangleF(x, y, w, h), format)
                        Else
                            ' A double size character is drawn in one cell, then stretched.
                            cellGraphics.Clear(Color.Transparent)
                            cellGraphics.DrawString(c, font, cellBrushes(fg), New RectangleF(0, 0, w, h), format)
                            g.DrawImage(cell, x, y, cw, ch)
                        End If
                    End If
                    If showControlCodes And code < 32 Then
                        g.DrawString(Hex(code).PadLeft(2, "0"), codeFont, Brushes.Gray, New RectangleF(x, y, w, h), format)
                    End If
                End If
                ' Set-after attributes apply from the next cell on.
                Select Case code
                    Case 0 To 7
                        fg = code
                        mosaic = False
                        conceal = False
                    Case 8
                        flash = True
                    Case 13 To 15
                        If size <> code Then heldCode = 32
                        size = code
                    Case 16 To 23
                        fg = code - 16
                        mosaic = True
                        conceal = False
                    Case 31
                        hold = False
                End Select
            Next loop1
            coveredRow = doubleRow
        Next loop2
        g.Dispose()
        cellGraphics.Dispose()
        cell.Dispose()
        codeFont.Dispose()
        For Each brush As SolidBrush In cellBrushes
            brush.Dispose()
        Next
        bm.Tag = props
        Return bm
    End Function

    ''' <summary>
    ''' Bits 0 to 4 and 6 of the code are the six blocks, left to right and top to bottom.
    ''' Separated blocks leave a gap on their left and below.
    ''' </summary>
    Private Sub DrawMosaic(ByVal g As Graphics, ByVal code As Integer, ByVal separated As Boolean, ByVal brush As Brush, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim bits() As Integer = {1, 2, 4, 8, 16, 64}
        Dim xs() As Integer = {0, w \ 2, w}
        Dim ys() As Integer = {0, h \ 3, 2 * h \ 3, h}
        Dim gapX As Integer = 0
        Dim gapY As Integer = 0
        If separated Then
            gapX = Math.Max(1, w \ 6)
            gapY = Math.Max(1, h \ 10)
        End If
        Dim loop1 As Integer
        For loop1 = 0 To 5
            If (code And bits(loop1)) <> 0 Then
                Dim column As Integer = loop1 Mod 2
                Dim row As Integer = loop1 \ 2
                g.FillRectangle(brush, x + xs(column) + gapX, y + ys(row), xs(column + 1) - xs(column) - gapX, ys(row + 1) - ys(row) - gapY)
            End If
        Next loop1
    End Sub

End Class
