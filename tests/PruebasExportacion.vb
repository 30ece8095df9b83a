''' <summary>
''' Runs each export of FormMandarAExcel end to end, with a timer playing the user. While the call
''' blocks in its save dialog and message boxes, Responder accepts or cancels the dialog, accepts
''' each message box and records its caption in avisos, and records the progress label in progreso.
''' Each test then reopens the written file with ClosedXML, or reads it as text, and checks it.
''' xUnit builds a new instance for each test, so each test gets its own folder, caption list and
''' cancel flag, and Dispose deletes the folder and all its contents.
''' </summary>
Public Class PruebasExportacion
    Implements IDisposable

    Private ReadOnly carpeta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ' Captions of the message boxes shown, in order.
    Private ReadOnly avisos As New List(Of String)
    ''' <summary>
    ''' Holds the label text from the last tick before the form closed, which is why the tests check
    ''' only how it ends.
    ''' </summary>
    Private progreso As String
    ''' <summary>
    ''' A test sets this before calling Exportar to make Responder press Cancel on every save
    ''' dialog.
    ''' </summary>
    Private cancelar As Boolean

    Public Sub New()
        ' Mono's Desktop folder: the save dialogs open here and propose the cleaned title.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", carpeta)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(carpeta, True)
    End Sub

    ' Makes the call as a program would, while a timer answers the save dialog and the message
    ' boxes as a user would, and reads the progress label while the window is open.
    Private Sub Exportar(llamada As Action(Of FormMandarAExcel))
        ' A Forms timer ticks only through the message loop, which the modal dialogs and message
        ' boxes keep pumping while llamada is blocked, so it can answer them on the same thread.
        Using reloj As New Timer With {.Interval = 100}
            AddHandler reloj.Tick, AddressOf Responder
            reloj.Start()
            Using ventana As New FormMandarAExcel()
                llamada(ventana)
            End Using
        End Using
    End Sub

    Private Sub Responder(sender As Object, e As EventArgs)
        ' The array is a copy because pressing a button closes a form, which would change
        ' OpenForms during the loop.
        For Each ventana As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If TypeOf ventana Is FormMandarAExcel Then
                progreso = ventana.Controls("labelProcesando2").Text
            ElseIf ventana.Text.StartsWith("Guardar archivo") Then
                If cancelar Then ventana.CancelButton.PerformClick() Else ventana.AcceptButton.PerformClick()
            Else
                ' The caption is recorded before the click, so avisos keeps the order in which the
                ' boxes appeared.
                avisos.Add(ventana.Text)
                ventana.AcceptButton.PerformClick()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column names are columna0, columna1 and so on, so repeated header texts are allowed. At
    ''' least two headers are needed because column 1 is typed Decimal.
    ''' </summary>
    Private Shared Function Grilla(ParamArray encabezados() As String) As DataGridView
        Dim grid As New DataGridView()
        For i As Integer = 0 To encabezados.Length - 1
            grid.Columns.Add("columna" & i, encabezados(i))
        Next
        grid.Columns(1).ValueType = GetType(Decimal)
        grid.Rows.Add("Pan", 1.5D)
        grid.Rows.Add("Leche", 2.25D)
        Return grid
    End Function

    Private Shared Function Tabla() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("Producto", GetType(String))
        dt.Columns.Add("Cantidad", GetType(Integer))
        dt.Columns.Add("Precio", GetType(Double))
        dt.Columns.Add("Fecha", GetType(Date))
        ' The first product holds quotes and a comma to exercise CSV quoting. The second row's
        ' DBNull price and date must come out as empty cells.
        dt.Rows.Add("Pan ""casero"", integral", 3, 1.5, New Date(2026, 1, 15))
        dt.Rows.Add("Leche", 2, DBNull.Value, DBNull.Value)
        Return dt
    End Function

    Private Function Hoja(nombre As String) As IXLWorksheet
        Return New XLWorkbook(Path.Combine(carpeta, nombre)).Worksheet(1)
    End Function

    ' Excel reads NumberFormat with its own separators, whatever the culture.
    Private Const formatoNumero As String = "#,0.00"

    <Fact>
    Public Sub GrillaAExcelComoTextoSinLaFilaNueva()
        Dim grid As DataGridView = Grilla("Producto", "Precio")
        ' The grid keeps a new row at index 2. The test expects five used rows: title in row 2,
        ' headers in row 3, and data in rows 4 and 5, so the new row is never exported.
        Assert.True(grid.Rows(2).IsNewRow)
        Exportar(Sub(f) f.ExportarDatosExcel(grid, "Ventas"))

        Dim h As IXLWorksheet = Hoja("Ventas.xlsx")
        Assert.Equal("Ventas", h.Cell("A2").GetString())
        Assert.Equal("A2:B2", h.Cell("A2").MergedRange().RangeAddress.ToStringRelative())
        Assert.True(h.Cell("B3").Style.Font.Bold)
        Assert.Equal({"Producto", "Pan", "Leche"}, {h.Cell("A3").GetString(), h.Cell("A4").GetString(), h.Cell("A5").GetString()})
        Assert.Equal(XLDataType.Text, h.Cell("B4").DataType)
        ' The decimal is written as text in the current culture's form, under the column's "@"
        ' format.
        Assert.Equal(1.5D.ToString(), h.Cell("B4").GetString())
        Assert.Equal("@", h.Column(2).Style.NumberFormat.Format)
        Assert.Equal(5, h.LastRowUsed().RowNumber())
        Assert.Equal(XLBorderStyleValues.Thin, h.Cell("A3").Style.Border.TopBorder)
        Assert.Equal(XLBorderStyleValues.Thin, h.Cell("B5").Style.Border.BottomBorder)
        Assert.Equal(XLBorderStyleValues.Thin, h.Cell("A4").Style.Border.RightBorder)
        ' Borders start at the header row, so the title row has no top border.
        Assert.Equal(XLBorderStyleValues.None, h.Cell("A2").Style.Border.TopBorder)
        Assert.Equal("DOCUMENTO GUARDADO", avisos(0))
        ' The expected ending follows the current culture's decimal separator. Under es-ES, the
        ' same label ends in "100,00%".
        Assert.EndsWith("100.00%", progreso)
    End Sub

    <Fact>
    Public Sub TablaAExcelComoTexto()
        ' The third argument names the file, Tabla.xlsx, apart from the title.
        Exportar(Sub(f) f.ExportarDatosExcel(Tabla(), "Ventas", "Tabla"))

        Dim h As IXLWorksheet = Hoja("Tabla.xlsx")
        Assert.Equal("Ventas", h.Cell("A2").GetString())
        Assert.Equal({"Producto", "Cantidad", "Precio", "Fecha"}, h.Range("A3:D3").Cells().Select(Function(c) c.GetString()))
        Assert.Equal(XLDataType.Text, h.Cell("B4").DataType)
        Assert.Equal(New Date(2026, 1, 15).ToString(), h.Cell("D4").GetString())
        Assert.True(h.Cell("C5").IsEmpty())
        Assert.Equal("DOCUMENTO GUARDADO", avisos(0))
        Assert.EndsWith("100.00%", progreso)
    End Sub

    <Fact>
    Public Sub GrillaAExcelConservandoFormato()
        Dim cultura As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' The export runs on this thread, so under es-ES it must still write formatoNumero
        ' unchanged. Finally restores the culture even if the export throws.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Try
            Exportar(Sub(f) f.ExportarDatosExcel_ConservarFormato(Grilla("Producto", "Precio"), "Ventas"))
        Finally
            Globalization.CultureInfo.CurrentCulture = cultura
        End Try

        Dim h As IXLWorksheet = Hoja("Ventas.xlsx")
        Assert.Equal(2.25, h.Cell("B5").GetDouble())
        Assert.Equal(formatoNumero, h.Column(2).Style.NumberFormat.Format)
        Assert.Equal(XLDataType.Text, h.Cell("A4").DataType)
        Assert.EndsWith("100,00%", progreso)
    End Sub

    <Fact>
    Public Sub TablaAExcelConservandoFormato()
        Exportar(Sub(f) f.ExportarDatosExcel_ConservarFormato(Tabla(), "Ventas"))

        Dim h As IXLWorksheet = Hoja("Ventas.xlsx")
        Assert.Equal(XLDataType.Number, h.Cell("B4").DataType)
        ' Only the Double column gets the two-decimal format; the Integer column keeps another
        ' one.
        Assert.NotEqual(formatoNumero, h.Column(2).Style.NumberFormat.Format)
        Assert.Equal(1.5, h.Cell("C4").GetDouble())
        Assert.Equal(formatoNumero, h.Column(3).Style.NumberFormat.Format)
        Assert.Equal(XLDataType.DateTime, h.Cell("D4").DataType)
        Assert.True(h.Cell("D5").IsEmpty())
        Assert.EndsWith("100.00%", progreso)
    End Sub

    <Fact>
    Public Sub TablaACsvConYSinEncabezados()
        Exportar(Sub(f) f.ExportarDatosCSV(Tabla(), "Con", True))
        Exportar(Sub(f) f.ExportarDatosCSV(Tabla(), "Sin", False))

        Dim filas As String() = File.ReadAllLines(Path.Combine(carpeta, "Con.csv"))
        Assert.Equal("Producto,Cantidad,Precio,Fecha", filas(0))
        ' A field holding a comma is wrapped in quotes and its own quotes are doubled. For
        ' example, Pan "casero", integral becomes "Pan ""casero"", integral". Numbers and the date
        ' follow the current culture, as the interpolation does.
        Assert.Equal($"""Pan """"casero"""", integral"",3,{1.5},{New Date(2026, 1, 15)}", filas(1))
        Assert.Equal("Leche,2,,", filas(2))
        ' Without headers, the file equals the header version minus its first line.
        Assert.Equal(filas.Skip(1), File.ReadAllLines(Path.Combine(carpeta, "Sin.csv")))
        Assert.Equal({"DOCUMENTO GUARDADO", "DOCUMENTO GUARDADO"}, avisos)
        Assert.EndsWith("100.00%", progreso)
    End Sub

    <Fact>
    Public Sub GrillaACsv()
        Exportar(Sub(f) f.ExportarDatosCSV(Grilla("Producto", "Precio"), "Ventas", True))

        Assert.Equal({"Producto,Precio", $"Pan,{1.5D}", $"Leche,{2.25D}"}, File.ReadAllLines(Path.Combine(carpeta, "Ventas.csv")))
        Assert.EndsWith("100.00%", progreso)
    End Sub

    <Fact>
    Public Sub NombreSinCaracteresNoValidos()
        ' "/" is dropped and the space kept, so "Ventas 1/2" becomes "Ventas 12".
        Assert.Equal("Ventas 12", New FormMandarAExcel().EliminarCaracteresNoValidos("Ventas 1/2"))
    End Sub

    <Fact>
    Public Sub DialogoCanceladoNoGuardaNada()
        cancelar = True
        Exportar(Sub(f) f.ExportarDatosExcel(Tabla(), "Ventas"))
        Exportar(Sub(f) f.ExportarDatosCSV(Tabla(), "Ventas", True))

        Assert.Empty(Directory.GetFiles(carpeta))
        ' Each cancelled dialog gives one "ARCHIVO SIN GUARDAR", and no file is written.
        Assert.Equal(2, avisos.Where(Function(a) a = "ARCHIVO SIN GUARDAR").Count())
    End Sub

    <Fact>
    Public Sub EncabezadosRepetidosDanErrorAlExportar()
        ' Only the header texts repeat; the column names differ. The test expects a single error
        ' box and no file.
        Exportar(Sub(f) f.ExportarDatosExcel(Grilla("Producto", "Producto"), "Ventas"))

        Assert.Equal({"ERROR AL EXPORTAR"}, avisos)
        Assert.Empty(Directory.GetFiles(carpeta))
    End Sub

    <Fact>
    Public Sub TituloSobreVeintiochoColumnas()
        Dim dt As New DataTable()
        ' Twenty-eight columns push the last letter past Z: column 26 is Z, 27 is AA, 28 is AB.
        ' The title merge and the borders must reach AB, while only C1 holds a value.
        For i As Integer = 1 To 28
            dt.Columns.Add("C" & i)
        Next
        dt.Rows.Add("x")
        Exportar(Sub(f) f.ExportarDatosExcel(dt, "Ventas"))

        Dim h As IXLWorksheet = Hoja("Ventas.xlsx")
        Assert.Equal("A2:AB2", h.Cell("A2").MergedRange().RangeAddress.ToStringRelative())
        Assert.Equal("C28", h.Cell("AB3").GetString())
        Assert.Equal(XLBorderStyleValues.Thin, h.Cell("AB4").Style.Border.RightBorder)
    End Sub
End Class
