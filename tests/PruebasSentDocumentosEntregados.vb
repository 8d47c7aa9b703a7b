' The jobs of SentDocumentosEntregados, on the rows of tests/Datos.sql.
Public Class PruebasSentDocumentosEntregados
    Implements IClassFixture(Of Servidor)
    Dim sent As New SentDocumentosEntregados.SentDocumentosEntregados

    ' The given columns of each row of a table or of a reader (read whole and closed), as "a|b".
    Shared Function Filas(ByVal origen As Object, ByVal ParamArray columnas As String()) As String()
        Dim tabla As DataTable = TryCast(origen, DataTable)
        If tabla Is Nothing Then
            tabla = New DataTable
            tabla.Load(origen)
            origen.Close()
        End If
        Return tabla.Rows.Cast(Of DataRow).Select(Function(f) String.Join("|", columnas.Select(Function(c) f(c)))).ToArray()
    End Function

    ' The state of the connection that the last call opened.
    Function EstadoConexion() As ConnectionState
        Return sent.GetType().GetField("cnn", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(sent).State
    End Function

    <Fact>
    Sub DsRecorrerCodigoDaUnaFilaPorPlanillaDeLaEmpresa()
        Assert.Equal({"10|101", "10|103"}, Filas(sent.DsRecorrerCodigo(1).Tables(0), "CODCOMPROBANTE", "NUMERO").OrderBy(Function(f) f))
    End Sub

    <Fact>
    Sub DsRecorrerDescripcionRepiteLaCabeceraPorVenta()
        Assert.Equal({"PE|ENTREGA|05/03/2026|1|C01|JUAN|N", "PE|ENTREGA|05/03/2026|1|C01|JUAN|N"},
                     Filas(sent.DsRecorrerDescripcion(10, 101, 1).Tables(0), "NUMTIPOCOMPRO", "DESCOMPROBANTE", "FECHAPLANILLA", "CODCOBRADOR", "NUMCOBRADOR", "DESCOBRADOR", "RENDIDO"))
    End Sub

    <Fact>
    Sub DrCargarDetalleDocumentosEntregadosTraeLasVentasDeLaPlanillaDeLaEmpresa()
        ' Company 2 has a sheet of the same type and number.
        Assert.Equal({"FC|F1|GS|1100|LOPEZ MARIA", "FC|F2|GS|200|LOPEZ MARIA"},
                     Filas(sent.DrCargarDetalleDocumentosEntregados(10, "101", 1), "NUMTIPOCOMPRO", "NUMVENTA", "NUMMONEDA", "IMPORTE", "CLIENTE").OrderBy(Function(f) f))
        ' Closing the reader closes its connection.
        Assert.Equal(ConnectionState.Closed, EstadoConexion())
    End Sub

    <Fact>
    Sub DsCargarDatosSumaLosSaldosDeLaVenta()
        Assert.Equal({"GS|80|1|100|LOPEZ MARIA"}, Filas(sent.DsCargarDatos(1, 20, "F1").Tables(0), "NUMMONEDA", "SALDO", "CODVENTA", "NUMCLIENTE", "CLIENTE"))
        ' Nothing as the number is sent as an empty string, which no sale has.
        Assert.Empty(sent.DsCargarDatos(1, 20, Nothing).Tables(0).Rows)
    End Sub

    <Fact>
    Sub DtCargarDetalleConsultaDebitosClientesTraeLaPlanillaEntregadaYElSaldo()
        Dim t = sent.DtCargarDetalleConsultaDebitosClientes(1, 1)
        ' Three installments: the amount is the sale's once, and the earliest due date is 10/04, not 09/05.
        Assert.Equal({"F1|80|10/04/2026|1100|103|S|PE|ENTREGA|JUAN|01/03/2026|CENTRO|ASUNCION|ANA"},
                     Filas(t, "NUNVENTA", "SALDO", "FECHAVENCIMIENTO", "IMPORTE", "NUMEROPLANILLA", "RENDIDO", "NUMTIPOCOMPROPLANILLA", "DESCOMPROBANTEPLANILLA", "DESCOBRADOR", "FECHAMOVIMIENTO", "DESZONA", "DESCIUDAD", "DESVENDEDOR"))
        Assert.Equal(#3/15/2026#, t.Rows(0)!FECGRA)
        ' A sale with no installments gives an empty table.
        Assert.Empty(sent.DtCargarDetalleConsultaDebitosClientes(3, 1).Rows)
    End Sub

    <Fact>
    Sub DtCargarDetalleConsultaDebitosClientes1TraeLaPlanillaDevuelta()
        Dim t = sent.DtCargarDetalleConsultaDebitosClientes1(1, 1)
        Assert.Equal({"F1|80|10/04/2026|1100|201|PD|DEVOLUCION|JUAN"}, Filas(t, "NUNVENTA", "SALDO", "FECHAVENCIMIENTO", "IMPORTE", "NUMEROPLANILLA", "NUMTIPOCOMPROPLANILLA", "DESCOMPROBANTEPLANILLA", "DESCOBRADOR"))
        Assert.False(t.Columns.Contains("RENDIDO"))
    End Sub

    <Fact>
    Sub DrCargarGrillaPagosDaElReciboUnaVezPorCuotaAfectada()
        Assert.Equal({"RC|R1|10/04/2026|80", "RC|R1|10/04/2026|80"}, Filas(sent.DrCargarGrillaPagos(1, 1), "NUMTIPOCOMPRO", "NUMCOMPROBANTE", "FECHACOBRO", "IMPORTERECIBO"))
        Assert.Equal(ConnectionState.Closed, EstadoConexion())
    End Sub

    <Fact>
    Sub DrCargarGrillaMovimientoOrdenaEntregasYDevolucionesPorFecha()
        Assert.Equal({"PE|101|05/03/2026", "PD|201|10/03/2026", "PE|103|15/03/2026"}, Filas(sent.DrCargarGrillaMovimiento(1, 1), "NUMTIPOCOMPRO", "NUMEROPLANILLA", "FECHAPLANILLA"))
        Assert.Equal(ConnectionState.Closed, EstadoConexion())
    End Sub

    <Fact>
    Sub Rango2BuscaEnLaTablaDeLaEmpresaYDaCeroSinCoincidencia()
        Assert.Equal("JUAN", sent.rango2("DESCOBRADOR", "COBRADOR", "NUMCOBRADOR", "C01", 1, ""))
        Assert.Equal("0", sent.rango2("DESCOBRADOR", "COBRADOR", "NUMCOBRADOR", "C01", 2, ""))
        ' A table name that does not exist reaches the caller as the engine's error.
        Assert.Throws(Of SqlException)(Function() sent.rango2("DESCOBRADOR", "NOEXISTE", "NUMCOBRADOR", "C01", 1, ""))
    End Sub
End Class
