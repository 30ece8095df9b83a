Imports System.IO
Imports System.Text
Imports System.Windows.Forms.DataGridView
Imports Microsoft.Office.Interop
''' <summary>
''' Progress window that exports a grid or table to a new Excel workbook or to a CSV file and closes
''' itself once the save dialog has been answered.
''' </summary>
Public Class FormMandarAExcel
    Private CONSERVAR_FORMATO As Boolean
    Private CONVERTIR_TABLA As Boolean = False
    ''' <summary>
    ''' Excel starts when an Excel export begins and is quit and released at the end of GuardarExcel,
    ''' so each form instance serves a single Excel export and a CSV export never starts it.
    ''' </summary>
    Private excelApp As Excel.Application
    'Barra de progreso
    Dim avance As Double = 0
    Public Sub ExportarDatosExcel(DataGridView1 As DataGridView, titulo As String, Optional nombreArchivo As String = Nothing)
        Try
            ' Progress restarts at zero because each phase below adds its share on top of the
            ' running total.
            avance = 0
            Me.Show()
            CONSERVAR_FORMATO = False
            CONVERTIR_TABLA = True

            Dim dt As DataTable = ConvertirDataGridViewADataTable(DataGridView1, True)

            ' In VB, comparing a String to Nothing with <> treats Nothing as an empty string, so
            ' an empty name also falls back to the title.
            ExportarDatos(dt, titulo, If(nombreArchivo <> Nothing, nombreArchivo, titulo))

        Catch ex As Exception
            MessageBox.Show("Error al exportar: " & ex.Message, "ERROR AL EXPORTAR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Public Sub ExportarDatosExcel(Datatable1 As DataTable, titulo As String, Optional nombreArchivo As String = Nothing)
        Try
            avance = 0
            Me.Show()
            CONSERVAR_FORMATO = False
            ExportarDatos(Datatable1, titulo, If(nombreArchivo <> Nothing, nombreArchivo, titulo))

        Catch ex As Exception
            MessageBox.Show("Error al exportar: " & ex.Message, "ERROR AL EXPORTAR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Sub ExportarDatosExcel_ConservarFormato(DataGridView1 As DataGridView, titulo As String, Optional nombreArchivo As String = Nothing)
        Try
            avance = 0
            Me.Show()
            CONSERVAR_FORMATO = True
            CONVERTIR_TABLA = True

            Dim dt As DataTable = ConvertirDataGridViewADataTable(DataGridView1, True)

            ExportarDatos(dt, titulo, If(nombreArchivo <> Nothing, nombreArchivo, titulo))

        Catch ex As Exception
            MessageBox.Show("Error al exportar: " & ex.Message, "ERROR AL EXPORTAR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Public Sub ExportarDatosExcel_ConservarFormato(Datatable1 As DataTable, titulo As String, Optional nombreArchivo As String = Nothing)
        Try
            avance = 0
            Me.Show()
            CONSERVAR_FORMATO = True

            ExportarDatos(Datatable1, titulo, If(nombreArchivo <> Nothing, nombreArchivo, titulo))

        Catch ex As Exception
            MessageBox.Show("Error al exportar: " & ex.Message, "ERROR AL EXPORTAR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Sub ExportarDatosCSV(Datatable1 As DataTable, nombreArchivo As String, conEncabezados As Boolean)
        Try
            avance = 0
            Me.Show()
            GeneraArchivoCSV(Datatable1, nombreArchivo, conEncabezados)

        Catch ex As Exception
            MessageBox.Show("Error al exportar: " & ex.Message, "ERROR AL EXPORTAR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Public Sub ExportarDatosCSV(DataGridView1 As DataGridView, nombreArchivo As String, conEncabezados As Boolean)
        Try
            avance = 0
            Me.Show()
            CONVERTIR_TABLA = True
            Dim dt As DataTable = ConvertirDataGridViewADataTable(DataGridView1, False)

            GeneraArchivoCSV(dt, nombreArchivo, conEncabezados)

        Catch ex As Exception
            MessageBox.Show("Error al exportar: " & ex.Message, "ERROR AL EXPORTAR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ActualizarLabelPorcentajeExcel(total As Integer, proceso As Short)
        Dim valorFuncion As Double
        Select Case proceso
            Case 1 'Hacerlo en el proceso de imprimir columnas 2 metodos
                valorFuncion = 25
            Case 2 'Iterar columnas
                valorFuncion = 25
            Case 3 'Nombre de las columnas en el archivo
                ' Each call adds valorFuncion / total, so a phase adds its full share after total
                ' calls. Grid exports add 25 + 25 + 20 + 30 = 100, and table exports add 40 + 60 =
                ' 100. With 4 columns, each header adds 20 / 4 = 5.
                valorFuncion = If(CONVERTIR_TABLA, 20, 40)
            Case 4 'Imprimir las filas en el archivo de excel 4 metodos
                valorFuncion = If(CONVERTIR_TABLA, 30, 60)
        End Select
        avance += valorFuncion / total
        labelProcesando2.Text = "Exportando a Excel           " & Math.Round(avance, 2).ToString("F2") & "%"
    End Sub

    Private Sub ActualizarLabelPorcentajeCSV(total As Integer, proceso As Short)
        Dim valorFuncion As Double
        Select Case proceso 'NOTA LAS ADICIONES PUEDEN QUE SE PASEN DE 100%
            Case 1 'Hacerlo en el proceso de imprimir columnas 2 metodos
                valorFuncion = 25
            Case 2 'Iterar columnas
                valorFuncion = 25
            Case 3 'Nombre de las columnas en el archivo
                ' Same share scheme as the Excel bar: 25 + 25 + 50 = 100 for grids, and the full
                ' 100 across the rows for tables.
                valorFuncion = If(CONVERTIR_TABLA, 50, 100)
        End Select
        avance += valorFuncion / total
        labelProcesando2.Text = "Exportando a CSV          " & Math.Round(avance, 2).ToString("F2") & "%"
    End Sub

    Private Function ConvertirDataGridViewADataTable(DataGridView1 As DataGridView, EsExcel As Boolean) As DataTable
        ' Vamos a agregar las columnas del DataGridView al DataTable
        Dim dt As New DataTable()
        For Each column As DataGridViewColumn In DataGridView1.Columns
            If EsExcel = True Then
                ActualizarLabelPorcentajeExcel(DataGridView1.Columns.Count, 1)
            Else
                ActualizarLabelPorcentajeCSV(DataGridView1.Columns.Count, 1)
            End If
            ' Columns are keyed by HeaderText, so two grid columns with the same header text make
            ' Add throw a DuplicateNameException. Columns without a ValueType are stored as
            ' String.
            dt.Columns.Add(column.HeaderText, If(column.ValueType IsNot Nothing, column.ValueType, GetType(String)))
        Next
        ' Agregar las filas del DataGridView al DataTable
        For i As Integer = 0 To DataGridView1.Rows.Count - 1
            If EsExcel = True Then
                ' The total includes the new row, which is counted here but skipped below, so this
                ' phase still sums to 25.
                ActualizarLabelPorcentajeExcel(DataGridView1.Rows.Count, 2)
            Else
                ActualizarLabelPorcentajeCSV(DataGridView1.Rows.Count, 2)
            End If
            Dim row As DataGridViewRow = DataGridView1.Rows(i)
            If Not row.IsNewRow Then ' Ignorar la fila nueva
                Dim dataRow As DataRow = dt.NewRow()
                For Each column As DataGridViewColumn In DataGridView1.Columns
                    ' The row is indexed by header text but the cell is read by column Name, so
                    ' both must stay unique.
                    dataRow(column.HeaderText) = row.Cells(column.Name).Value
                Next
                dt.Rows.Add(dataRow)
            End If
        Next
        ' Retorna el DataTable con los datos del DataGridView
        Return dt
    End Function
    'Función para generar el Excel x
    Public Sub ExportarDatos(dataTable1 As DataTable, titulo As String, nombreArchivo As String)

        '************************************************************************************************************************
        ' Agrega un documento nuevo a la aplicación de Excel  '
        '***********************************************************************************************************************

        Try
            ' Letter of the last column, used for the title merge and the border ranges.
            Dim letraColumna As String = ObtenerLetraColumna(dataTable1.Columns.Count)
            ' Without alerts, quitting discards a workbook that was not saved instead of asking.
            excelApp = New Excel.Application With {.DisplayAlerts = False}
            Dim libro As Excel.Workbook = excelApp.Workbooks.Add()
            Dim hoja As Excel.Worksheet = libro.Sheets(1)

            ' Exportamos el titulo a excel
            hoja.Cells(2, 1) = titulo
            ' The title sits in row 2, merged across every exported column. Headers go in row 3
            ' and data starts in row 4.
            Dim range1 As Excel.Range = hoja.Range("A2", $"{letraColumna}2")
            range1.Merge()
            range1.Font.Bold = True
            range1.Font.Size = 12
            '*********************************************************************************************************************

            '  Exporta las cabeceras tal y como salen en la datagrid, por lo tanto, puede llevar 
            '  filtro si la propiedade AllowUserToOrderColumnsM estan a true

            '*********************************************************************************************************************
            'Este es el proceso en el que se sacan los nombres de las columnas a excel
            For x As Integer = 0 To dataTable1.Columns.Count - 1
                ActualizarLabelPorcentajeExcel(dataTable1.Columns.Count, 3)
                hoja.Cells(3, x + 1) = dataTable1.Columns(x).ColumnName
            Next
            '*********************************************************************************************************************
            '******************************************************
            '  Exporta el contenido del DataGridview a Excel
            '******************************************************
            'Este proceso es el que ocupa el mayor tiempo
            For x As Integer = 0 To dataTable1.Columns.Count - 1
                For y As Integer = 0 To dataTable1.Rows.Count - 1
                    ' The total is cells, not rows, because this is called once per cell.
                    ActualizarLabelPorcentajeExcel(dataTable1.Columns.Count * dataTable1.Rows.Count, 4)
                    Dim range3 As Excel.Range = hoja.Cells(y + 4, x + 1)
                    Dim valor As Object = dataTable1.Rows(y)(x)
                    If CONSERVAR_FORMATO = False Then
                        ' The text format must be set before Value is assigned, so numbers and
                        ' dates keep their displayed form instead of being converted by Excel.
                        range3.EntireColumn.NumberFormat = "@"
                    Else
                        Dim tipoValor As Type = valor.GetType()
                        ' Only Decimal and Double get the number format. DBNull cells and other
                        ' types keep the column's existing format.
                        If tipoValor Is GetType(Decimal) OrElse tipoValor Is GetType(Double) Then
                            'Si es numero se le agrega el formato de 2 decimales con separador de miles, que Excel muestra con los de su configuración regional
                            range3.EntireColumn.NumberFormat = "#,0.00"
                        End If
                    End If
                    range3.Value = valor
                Next
            Next
            ' The row count is passed, so the bordered block runs from row 3 to row count + 3; 10
            ' rows give A3 to the last letter at row 13.
            DibujarBordes(dataTable1.Rows.Count, hoja, letraColumna)
            hoja.Columns.AutoFit()
            ' Guarda el documento de Excel
            GuardarExcel(nombreArchivo, libro, hoja)

        Catch ex As Exception
            ' An error before the save leaves the workbook unsaved, and quitting discards it.
            excelApp?.Quit()
            MessageBox.Show(ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Runs after success or after an error has been shown, so the window never stays open
        ' after an Excel export.
        Me.Close()
    End Sub


    'Gudarda y libera recursos de excel
    Private Sub GuardarExcel(nombreArchivo As String, ByRef libro As Excel.Workbook, ByRef hoja As Excel.Worksheet)
        Dim dialogo As New SaveFileDialog()
        dialogo.Filter = "Excel Files (*.xlsx)|*.xlsx"
        dialogo.Title = "Guardar archivo Excel"
        dialogo.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        dialogo.FileName = EliminarCaracteresNoValidos(nombreArchivo)

        ' Only an accepted dialog saves the workbook; a cancelled one quits Excel, discarding it.
        If dialogo.ShowDialog() = DialogResult.OK Then
            Dim rutaArchivo As String = dialogo.FileName
            libro.SaveAs(rutaArchivo)
            libro.Close()
            excelApp.Quit()
            MessageBox.Show($"Archivo guardado correctamente con el nombre de: {Path.GetFileName(rutaArchivo)}", "DOCUMENTO GUARDADO", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            excelApp.Quit()
            MessageBox.Show("La operación a sido cancelada por lo que no se ha guardado ningún archivo.", "ARCHIVO SIN GUARDAR", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' Objects are released from the sheet up to the application.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(hoja)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(libro)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(excelApp)
    End Sub

    ''' <summary>
    ''' Removes every character Windows rejects in a file name; "Ventas 1/2" becomes "Ventas 12".
    ''' </summary>
    Public Function EliminarCaracteresNoValidos(nombreArchivo As String) As String
        Dim caracteresNoValidos As Char() = Path.GetInvalidFileNameChars()
        For Each caracter As Char In caracteresNoValidos
            nombreArchivo = nombreArchivo.Replace(caracter.ToString(), String.Empty)
        Next
        Return nombreArchivo
    End Function

    Private Sub DibujarBordes(numeroFilas As Integer, hoja As Excel.Worksheet, letraColumna As String)
        ' rango1 covers the header row plus every data row. The title row is left without borders.
        Dim rango1 As Excel.Range = hoja.Range("A3", $"{letraColumna}{numeroFilas + 3}")
        rango1.Font.Size = 8
        'Dibujar borde alrededor del rango
        rango1.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
        rango1.Borders.Weight = Excel.XlBorderWeight.xlThin
        rango1.Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlContinuous
        rango1.Borders(Excel.XlBordersIndex.xlInsideHorizontal).Weight = Excel.XlBorderWeight.xlThin

        rango1.Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlContinuous
        rango1.Borders(Excel.XlBordersIndex.xlInsideVertical).Weight = Excel.XlBorderWeight.xlThin

        rango1.Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
        rango1.Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin

        rango1.Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
        rango1.Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
        'Poner el texto de la fila que contiene los nombres de las columnas en negrita
        Dim rango2 As Excel.Range = hoja.Range("A3", $"{letraColumna}3")
        rango2.Font.Bold = True
        rango2.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
        rango2.Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
    End Sub
    Private Function ObtenerLetraColumna(numeroColumnas As Integer) As String
        Dim letra As String = ""

        ' Bijective base 26: the decrement makes 26 map to "Z" rather than "A@". For 28, 27 mod 26
        ' = 1 gives "B", then 27 \ 26 = 1, and 0 mod 26 gives "A", so the result is "AB". Zero
        ' columns give an empty string.
        While numeroColumnas > 0
            numeroColumnas -= 1
            Dim residuo As Integer = numeroColumnas Mod 26
            letra = Chr(residuo + 65) & letra
            numeroColumnas \= 26
        End While

        Return letra
    End Function

    '****************************************************************************************
    '****************************************************************************************
    '															'FUNCIONES PARA GENERAR EL CSV'
    '****************************************************************************************
    '****************************************************************************************

    Private Sub GeneraArchivoCSV(DataTable1 As DataTable, nombreArchivo As String, conEncabezados As Boolean)
        Dim sb As New StringBuilder()

        If conEncabezados Then
            ' Names and values are joined with commas, each quoted where CampoCSV needs it.
            Dim fila As String = String.Join(",", DataTable1.Columns.Cast(Of DataColumn).Select(Function(c) CampoCSV(c.ColumnName)).ToArray())
            sb.AppendLine(fila)
        End If

        For i As Integer = 0 To DataTable1.Rows.Count - 1
            Dim dataRow As DataRow = DataTable1.Rows(i)
            ' DBNull values become empty fields, since their ToString is empty.
            Dim fila As String = String.Join(",", dataRow.ItemArray.Select(Function(item) CampoCSV(item)).ToArray())
            sb.AppendLine(fila)
            ' Called once per row, so the rows add 100 for tables and 50 after a grid conversion.
            ActualizarLabelPorcentajeCSV(DataTable1.Rows.Count, 3)
        Next

        Try
            GuardarCSV(nombreArchivo, sb)
        Finally
            ' Closes the window after the file has been saved, the dialog cancelled or the save failed.
            Me.Close()
        End Try
    End Sub

    ' A field holding a comma, a quote or a line break goes between quotes, its quotes doubled.
    Private Function CampoCSV(valor As Object) As String
        Dim texto As String = valor.ToString()
        If texto.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return """" & texto.Replace("""", """""") & """"
        End If
        Return texto
    End Function


    Private Sub GuardarCSV(nombreArchivo As String, stringBuilder As StringBuilder)
        Using dialog As New SaveFileDialog()
            dialog.Filter = "Archivos CSV (*.csv)|*.csv"
            dialog.Title = "Guardar archivo CSV"
            dialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            dialog.FileName = EliminarCaracteresNoValidos(nombreArchivo)
            If dialog.ShowDialog() = DialogResult.OK Then
                Dim filePath = dialog.FileName
                ' Encoding.UTF8 writes a byte order mark at the start of the file.
                File.WriteAllText(filePath, stringBuilder.ToString(), encoding:=Encoding.UTF8)
                MessageBox.Show($"Archivo guardado correctamente con el nombre de: {Path.GetFileName(filePath)}", "DOCUMENTO GUARDADO", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("La operación a sido cancelada por lo que no se ha guardado ningún archivo.", "ARCHIVO SIN GUARDAR", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub


End Class
