''' <summary>
''' Example program: shows the rows of a text file (fields separated by ";") in a grid and makes
''' each export call of FormMandarAExcel, with the grid and with its table.
''' </summary>
Public Class VentanaEjemplo
    Inherits Form

    Private ReadOnly tabla As New DataTable() With {.Locale = Globalization.CultureInfo.InvariantCulture}
    Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill}
    Private ReadOnly titulo As New TextBox With {.Text = "Ventas", .Width = 150}
    Private ReadOnly conEncabezados As New CheckBox With {.Text = "Con encabezados", .Checked = True, .AutoSize = True}

    Public Shared Sub Main(args As String())
        Application.Run(New VentanaEjemplo(If(args.Length > 0, args(0), Nothing)))
    End Sub

    Public Sub New(archivo As String)
        Text = "MandarGridAExcel"
        Size = New Size(720, 360)
        tabla.Columns.Add("Producto", GetType(String))
        tabla.Columns.Add("Cantidad", GetType(Integer))
        tabla.Columns.Add("Precio", GetType(Decimal))
        tabla.Columns.Add("Fecha", GetType(Date))
        ' Main passes Nothing when there are no arguments, which leaves the table empty. Each
        ' line's fields must follow the column order Producto, Cantidad, Precio, Fecha. Rows.Add
        ' converts each string to its column's type, so a field that does not convert throws
        ' before the window exists. A line with fewer than four fields leaves the remaining
        ' columns at their defaults.
        If archivo IsNot Nothing Then
            For Each linea As String In File.ReadAllLines(archivo)
                tabla.Rows.Add(linea.Split(";"c))
            Next
        End If
        ' The grid shows the table itself, so the grid buttons and the table buttons export the
        ' same rows.
        grid.DataSource = tabla

        Dim barra As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        barra.Controls.AddRange({titulo, conEncabezados})
        ' The lambdas read titulo.Text and conEncabezados.Checked when clicked, not when the
        ' button is made, so edits in the bar apply to the next export.
        Agregar(barra, "Excel (grid)", Sub(f) f.ExportarDatosExcel(grid, titulo.Text))
        Agregar(barra, "Excel (tabla)", Sub(f) f.ExportarDatosExcel(tabla, titulo.Text))
        Agregar(barra, "Excel con formato (grid)", Sub(f) f.ExportarDatosExcel_ConservarFormato(grid, titulo.Text))
        Agregar(barra, "Excel con formato (tabla)", Sub(f) f.ExportarDatosExcel_ConservarFormato(tabla, titulo.Text))
        Agregar(barra, "CSV (grid)", Sub(f) f.ExportarDatosCSV(grid, titulo.Text, conEncabezados.Checked))
        Agregar(barra, "CSV (tabla)", Sub(f) f.ExportarDatosCSV(tabla, titulo.Text, conEncabezados.Checked))
        ' The Fill grid is added before the Top bar so docking gives the bar its strip first and
        ' the grid the rest. In the other order the bar would cover the top rows of the grid.
        Controls.Add(grid)
        Controls.Add(barra)
    End Sub

    ' One FormMandarAExcel serves one Excel export, so each click makes a new one.
    Private Sub Agregar(barra As FlowLayoutPanel, texto As String, exportar As Action(Of FormMandarAExcel))
        Dim boton As New Button With {.Text = texto, .AutoSize = True}
        AddHandler boton.Click, Sub() exportar(New FormMandarAExcel())
        barra.Controls.Add(boton)
    End Sub
End Class
