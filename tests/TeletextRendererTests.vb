Imports videotexclient

''' <summary>
''' The page as drawn: the live path through FormMain, and the attribute rules of the renderer.
''' </summary>
Public Class TeletextRendererTests

    ' Font size 16 gives cells 12 wide and 20 high.
    Private Shared Function Render(ByVal rows As String(), Optional ByVal blinkStatus As Integer = 0, Optional ByVal showHidden As Boolean = False, Optional ByVal showControlCodes As Boolean = False) As Bitmap
        ' The page has 25 rows, each padded to 40 characters, so any row not given is blank.
        Dim pp As New FormMain.PageProperties
        ReDim pp.row(24)
        For loop1 As Integer = 0 To 24
            pp.row(loop1) = If(loop1 < rows.Length, rows(loop1), "").PadRight(40)
        Next loop1
        Return New TeletextRenderer().GenerateBitmap(pp, 16, 0, False, blinkStatus, showHidden, showControlCodes, 0, False, Nothing, True)
    End Function

    ' The colour (ARGB) at a point of a cell, given in twelfths of its width and twentieths of its height.
    Private Shared Function At(ByVal bm As Bitmap, ByVal column As Integer, ByVal row As Integer, Optional ByVal x As Integer = 6, Optional ByVal y As Integer = 10) As Integer
        ' With the defaults, column 1 of row 0 gives the pixel (18, 10), the middle of that cell.
        Return bm.GetPixel(column * 12 + x, row * 20 + y).ToArgb
    End Function

    <Fact>
    Public Sub LivePageShowsWhatTheHostSent()
        UI.Run(Sub() UI.Form.ClientSize = New Size(700, 500))
        CallPrivate("VideotexCodeInsert", Chr(12) & Chr(27) & "A" & Chr(127))
        ' The live image has a 10-pixel margin, so the middle of column 1 lies at 10 + 1.5 cell
        ' widths.
        Dim size As Size = Run(Function() CType(GetField("pageRenderer"), TeletextRenderer).fontSizes(GetField("currentFontSize")))
        Dim bm As Bitmap = Run(Function() New Bitmap(Form.PictureBox1.Image))
        ' Chr(1) sets red from the next cell on, so the block in column 1 is red and column 2 is
        ' black.
        Assert.Equal(Color.Red.ToArgb, bm.GetPixel(10 + size.Width * 3 \ 2, 10 + size.Height \ 2).ToArgb)
        Assert.Equal(Color.Black.ToArgb, bm.GetPixel(10 + size.Width * 5 \ 2, 10 + size.Height \ 2).ToArgb)
        ' The image height less the two margins holds exactly 24 rows.
        Assert.Equal(24, CType(bm.Size.Height - 20, Integer) \ size.Height)
    End Sub

    <Fact>
    Public Sub ColoursTakeEffectAfterAndBackgroundsAtTheirCell()
        ' The cells are: 0 red, 1 block, 2 new background, 3 space, 4 black background, 5 space, 6
        ' blue, 7 block.
        Dim bm As Bitmap = Render({Chr(1) & Chr(127) & Chr(29) & " " & Chr(28) & " " & Chr(4) & Chr(127)})
        Dim props(,) As TeletextRenderer.CharacterProperties = bm.Tag
        Assert.Equal(Color.White, props(0, 0).foregroundColor)
        ' The cell that holds the colour code stays white, and red starts at column 1.
        Assert.Equal(Color.Red, props(1, 0).foregroundColor)
        Assert.Equal(Color.Red.ToArgb, At(bm, 1, 0))
        ' A new background takes the current foreground, red, starting at its own cell, so columns
        ' 2 and 3 are red; the black background code turns column 4 black at once.
        Assert.Equal(Color.Red.ToArgb, At(bm, 2, 0))
        Assert.Equal(Color.Red.ToArgb, At(bm, 3, 0))
        Assert.Equal(Color.Black.ToArgb, At(bm, 4, 0))
        ' The blue code in column 6 shows as a black space, and the block after it is blue.
        Assert.Equal(Color.Black.ToArgb, At(bm, 6, 0))
        Assert.Equal(Color.Blue.ToArgb, At(bm, 7, 0))
        ' Each row starts again white on black.
        Assert.Equal(Color.White, props(0, 1).foregroundColor)
    End Sub

    <Fact>
    Public Sub MosaicsAreBlocksSeparatedAndHeld()
        ' 33 sets the top left block only; letters in mosaic mode stay letters.
        Dim bm As Bitmap = Render({Chr(17) & Chr(33) & Chr(127) & Chr(26) & Chr(127) & "A",
                                   Chr(17) & Chr(30) & Chr(127) & Chr(18) & Chr(31) & Chr(19)})
        ' Mosaic 33 lights only the top-left part of the cell, so (3,3) is red and (9,3), at the
        ' top right, is black.
        Assert.Equal(Color.Red.ToArgb, At(bm, 1, 0, 3, 3))
        Assert.Equal(Color.Black.ToArgb, At(bm, 1, 0, 9, 3))
        ' The full block in column 2 is contiguous, so its bottom-left corner is lit; once
        ' separated mode starts at column 3, the block in column 4 leaves that corner dark but is
        ' lit at (3,10).
        Assert.Equal(Color.Red.ToArgb, At(bm, 2, 0, 0, 19))
        Assert.Equal(Color.Black.ToArgb, At(bm, 4, 0, 0, 19))
        Assert.Equal(Color.Red.ToArgb, At(bm, 4, 0, 3, 10))
        ' "A" in mosaic mode is drawn as a letter, so the left edge of its cell is black.
        Assert.Equal(Color.Black.ToArgb, At(bm, 5, 0, 0, 10))
        ' Hold shows the last mosaic in attribute cells, until release has been passed.
        Assert.Equal(Color.Black.ToArgb, At(bm, 1, 1))
        ' In row 1, hold at column 1 has no mosaic yet, so it is black; green at column 3 takes
        ' effect afterwards, so it shows the held block still red; release at column 4 also acts
        ' afterwards, so it shows the block in green; column 5 is black.
        Assert.Equal(Color.Red.ToArgb, At(bm, 3, 1))
        Assert.Equal(Color.Lime.ToArgb, At(bm, 4, 1))
        Assert.Equal(Color.Black.ToArgb, At(bm, 5, 1))
    End Sub

    <Fact>
    Public Sub DoubleHeightCoversTheRowBelow()
        Dim bm As Bitmap = Render({Chr(13) & Chr(127), Space(5) & Chr(127)})
        ' Double height at column 0 makes the block in column 1 span rows 0 and 1, and row 1's own
        ' block at column 5 is not drawn.
        Assert.Equal(Color.White.ToArgb, At(bm, 1, 0))
        Assert.Equal(Color.White.ToArgb, At(bm, 1, 1))
        Assert.Equal(Color.Black.ToArgb, At(bm, 5, 1))
        Assert.Equal(Color.Black.ToArgb, At(bm, 0, 0))
    End Sub

    <Fact>
    Public Sub ConcealFlashAndControlCodesFollowTheView()
        Dim rows As String() = {Chr(24) & Chr(127), Chr(8) & Chr(127), Chr(9) & Chr(127)}
        ' Row 0 is concealed, so it stays black unless showHidden is set.
        Assert.Equal(Color.Black.ToArgb, At(Render(rows), 1, 0))
        Assert.Equal(Color.White.ToArgb, At(Render(rows, showHidden:=True), 1, 0))
        ' Flashing row 1 shows in blink phases 0 and 4 and is hidden in phase 8, while steady row
        ' 2 still shows in phase 8.
        Assert.Equal(Color.White.ToArgb, At(Render(rows, 0), 1, 1))
        Assert.Equal(Color.White.ToArgb, At(Render(rows, 4), 1, 1))
        Assert.Equal(Color.Black.ToArgb, At(Render(rows, 8), 1, 1))
        Assert.Equal(Color.White.ToArgb, At(Render(rows, 8), 1, 2))
        Dim marked As Bitmap = Render(rows, showControlCodes:=True)
        Dim plain As Bitmap = Render(rows)
        ' Showing control codes must change at least one pixel of the top-left cell, where the
        ' conceal code sits.
        Assert.Contains(Enumerable.Range(0, 12 * 20), Function(i) marked.GetPixel(i Mod 12, i \ 12).ToArgb <> plain.GetPixel(i Mod 12, i \ 12).ToArgb)
    End Sub

End Class
