''' <summary>Canvas drawing (CSCanvas, CSCanvasRenderingContext2D) and tables (CSTable and its sections, rows and cells).</summary>
Public Class CanvasTableTests
    ''' <summary>
    ''' Each painted region is checked through the page's own getImageData rather than through the
    ''' .NET wrapper, so the assertions only pass once the drawing has really reached the canvas.
    ''' </summary>
    <Fact>
    Public Sub DrawsOnCanvas()
        TestHost.Run(
            Sub()
                ' Under a culture that writes decimals with a comma, as a program may run.
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                Dim View = TestHost.NewView(Of DOMBase)()
                TestHost.Load(View, "<canvas id=c width=100 height=20></canvas>")
                ' Reads the RGBA bytes of one pixel at (X, 5), joined with commas. For example,
                ' opaque red reads "255,0,0,255" and an unpainted pixel reads "0,0,0,0".
                Dim Pixel = Function(X As Integer) CStr(View.Evaluate($"Array.from(document.getElementById('c').getContext('2d').getImageData({X},5,1,1).data).join()"))
                Dim Canvas = CType(View.document.getElementById("c"), CSCanvas)
                Dim Ctx = Canvas.getContext("2d")
                ' Between DeferRendering and ApplyRendering the canvas is expected to stay
                ' untouched: the first pixel check, made before ApplyRendering, still reads
                ' transparent.
                Ctx.DeferRendering()
                Ctx.fillStyle = "rgb(255,0,0)"
                Ctx.fillRect(0, 0, 10, 10)
                ' The fractional arguments matter under the comma culture set above: the rectangle
                ' must span 60.5 to 70, so pixel 65 reads red. If "60,5" were passed to script as
                ' text, it would split into two arguments.
                Ctx.fillRect(60.5, 0, 9.5, 10)
                ' Square is copied into Path with addPath, and Path also gets a circle centred at
                ' 85 with radius 4. The end angle 6.2832 is just past 2π, so the circle is whole.
                ' One fill then paints both shapes blue, checked at pixels 25 and 85.
                Dim Path = Ctx.createPath2D, Square = Ctx.createPath2D
                Square.rect(20, 0, 10, 10)
                Path.addPath(Square)
                Path.arc(85, 5, 4, 0, 6.2832)
                Ctx.fillStyle = "rgb(0,0,255)"
                Ctx.fill(Path)
                ' Two stops at 0.5 give a hard edge halfway between x=40 and x=60, at x=50. Pixel
                ' 44 is pure green and pixel 56 pure yellow.
                Dim Grad = Ctx.createLinearGradient(40, 0, 60, 0)
                Grad.addColorStop(0, "rgb(0,255,0)")
                Grad.addColorStop(0.5, "rgb(0,255,0)")
                Grad.addColorStop(0.5, "rgb(255,255,0)")
                Ctx.fillStyle = Grad
                Ctx.fillRect(40, 0, 20, 10)
                Assert.Equal("0,0,0,0", Pixel(5))
                Ctx.ApplyRendering()
                Assert.Equal("255,0,0,255", Pixel(5))
                Assert.Equal("0,0,255,255", Pixel(25))
                Assert.Equal("0,255,0,255", Pixel(44))
                Assert.Equal("255,255,0,255", Pixel(56))
                Assert.Equal("255,0,0,255", Pixel(65))
                Assert.Equal("0,0,255,255", Pixel(85))
                ' (25, 5) lies inside the square that was added to Path from Square.
                Assert.True(Ctx.isPointInPath(Path, 25, 5))
                Ctx.globalAlpha = 0.5
                Assert.Equal(0.5D, Ctx.globalAlpha)
                Ctx.imageSmoothingEnabled = False
                Assert.False(Ctx.imageSmoothingEnabled)
                Ctx.font = "20px sans-serif"
                ' Only a loose range is asserted, because the width of the text depends on the
                ' font the system supplies.
                Assert.InRange(Ctx.measureText("It's here").width, 20D, 100D)
                Dim Img = Ctx.createImageData(2, 3)
                ' A 2×3 ImageData holds 2·3·4 = 24 zero bytes; New Byte(23) has upper bound 23, so
                ' it also has 24 bytes.
                Assert.Equal(New Byte(23) {}, Img.data)
                Assert.True(Ctx.canvas.Equals(Canvas))
            End Sub)
    End Sub

    <Fact>
    Public Sub BuildsAndReadsTable()
        TestHost.Run(
            Sub()
                Dim View = TestHost.NewView(Of DOMBase)()
                ' The table starts with one head row ("H") and one body row with id r1.
                TestHost.Load(View, "<table id=t><thead><tr><td>H</td></tr></thead><tbody><tr id=r1><td>a</td><td>b</td></tr></tbody></table>")
                Dim Table = CType(View.document.getElementById("t"), CSTable)
                ' insertRow with no index appends. The asserts below show the new row landing at
                ' the end of the last tbody, which gives the table row order H, a, c.
                Dim Cell = Table.insertRow().insertCell()
                Cell.textContent = "c"
                Cell.colSpan = 2
                Assert.Equal({"H", "a", "c"}, Table.rows.Select(Function(R) R.cells(0).textContent).ToArray)
                Assert.Equal("H", Table.tHead.rows(0).cells(0).textContent)
                ' rowIndex counts across the whole table, head rows included, so r1 is at index 1
                ' and the appended row at index 2.
                Assert.Equal(1, Table.rows.namedItem("r1").rowIndex)
                Dim Body = Table.tBodies(0)
                Assert.Equal(2, Body.rows.length)
                Assert.Equal(2, CType(Body.rows(1).cells(0), CSTableCell).colSpan)
                Assert.Equal(2, CType(Body.rows(1).cells(0), CSTableCell).rowIndex)
                ' -1 deletes the table's last row, which is the appended one, so the body is left
                ' with its original single row.
                Table.deleteRow(-1)
                Assert.Equal(1, Body.rows.length)
                ' The markup has no tfoot, so tFoot is Nothing rather than an empty section.
                Assert.Null(Table.tFoot)
            End Sub)
    End Sub
End Class
