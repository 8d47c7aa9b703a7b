' The calling program's part: calls each public function of SentDocumentosEntregados once on
' the rows of example/Datos.sql and prints what comes back.
Module Ejemplo
    Sub Main()
        Dim sent As New SentDocumentosEntregados.SentDocumentosEntregados
        Mostrar("DsRecorrerCodigo", sent.DsRecorrerCodigo(1).Tables(0))
        Mostrar("DsRecorrerDescripcion", sent.DsRecorrerDescripcion(10, 101, 1).Tables(0))
        Mostrar("DrCargarDetalleDocumentosEntregados", sent.DrCargarDetalleDocumentosEntregados(10, "101", 1))
        Mostrar("DsCargarDatos", sent.DsCargarDatos(1, 20, "001-0001").Tables(0))
        Mostrar("DtCargarDetalleConsultaDebitosClientes", sent.DtCargarDetalleConsultaDebitosClientes(1, 1))
        Mostrar("DtCargarDetalleConsultaDebitosClientes1", sent.DtCargarDetalleConsultaDebitosClientes1(2, 1))
        Mostrar("DrCargarGrillaPagos", sent.DrCargarGrillaPagos(1, 1))
        Mostrar("DrCargarGrillaMovimiento", sent.DrCargarGrillaMovimiento(2, 1))
        Console.WriteLine("rango2: " & sent.rango2("CODCOMPROBANTE", "TIPOCOMPROBANTE", "NUMTIPOCOMPRO", "PE", 1, ""))
    End Sub

    ' Prints a table, or a reader's rows, one line a row.
    Sub Mostrar(ByVal titulo As String, ByVal filas As Object)
        Dim tabla As DataTable = TryCast(filas, DataTable)
        If tabla Is Nothing Then
            tabla = New DataTable
            tabla.Load(filas)
            filas.Close()
        End If
        Console.WriteLine(titulo & ": " & String.Join(" | ", tabla.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each fila As DataRow In tabla.Rows
            Console.WriteLine("  " & String.Join(" | ", fila.ItemArray))
        Next
    End Sub
End Module
