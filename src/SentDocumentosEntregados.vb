' Reads, for one company, the sheets of delivered documents (DOCUMENTOSENTREGADOS) and returned
' documents (DOCUMENTOSDEVUELTOS) from SQL Server, together with the sales, customers,
' installments and collections linked to them. Each query method builds its SQL text, gets a
' connection from a BD.ABD instance and returns a filled DataSet or DataTable, an open
' SqlDataReader, or a single string. DataSet and DataTable methods close the connection
' themselves. Readers are opened with CommandBehavior.CloseConnection, so the connection stays
' open until the caller closes the reader. Every method shares the class's sql, cnn, cmd, da, dr,
' ds and dt fields and overwrites them on each call, so callers must use return values rather than
' these fields.
Imports System.Data.SqlClient
Public Class SentDocumentosEntregados
    Dim sentfuncion As New Funcion.Funcion
    Dim sentfuncion2 As New Funcion.Cadenas
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Working fields reused by every query method; a later call replaces what an earlier one
    ''' stored, including the cnn behind a reader still held by a caller.
    ''' </summary>
    Dim sql As String
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim dt As DataTable
    Dim cnn As SqlConnection
    Dim myTrans As SqlTransaction
    ''' <summary>
    ''' Some methods declare a local ser that hides this field, while others assign a new BD.ABD to
    ''' it; either way, each call works with its own BD.ABD instance.
    ''' </summary>
    Dim ser As New BD.ABD
    ''' <summary>
    ''' Walks the network adapters that have IP enabled, in WMI order, and returns the first
    ''' MacAddress that is not Nothing, or an empty string when no adapter reports one.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        Dim wmi As String = "SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled = true"
        Dim result As String
        For Each o As Management.ManagementObject In New Management.ManagementObjectSearcher(wmi).Get
            result = o.Item("MacAddress")
            If Not result Is Nothing Then Return result
        Next
        Return ""
    End Function
    'CARGAR LOS CODIGO DEL GRID
    Public Function DsRecorrerCodigo(ByVal empcodigo As Long) As DataSet
        ' A fresh SqlConnection is created first so that the Finally block has an object to close
        ' even when ser.Abrir throws.
        cnn = New SqlConnection
        Dim ser As New BD.ABD
        ds = New DataSet
        Try
            cnn = ser.Abrir
            sql = ""
            ' GROUP BY with no aggregates gives one row per distinct code and sheet pair: rows
            ' (3,'100'), (3,'100'), (3,'101') come back as two rows.
            sql = "SELECT CODCOMPROBANTE AS CODCOMPROBANTE, NUMEROPLANILLA AS NUMERO FROM DOCUMENTOSENTREGADOS WHERE CODEMPRESA = " & empcodigo & " GROUP BY CODCOMPROBANTE,NUMEROPLANILLA"
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(ds)
        Catch ex As Exception
            ' Errors are only shown, and the method still returns the DataSet created above, which
            ' then holds no tables.
            MsgBox(ex.ToString)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Builds a single summary row for one sale: customer, branch, currency, zone, city, seller,
    ''' latest delivery sheet data, outstanding balance and total. The connection is opened outside
    ''' the Try, so a failure in ser.Abrir reaches the caller.
    ''' </summary>
    Public Function DtCargarDetalleConsultaDebitosClientes(ByVal codventa As Long, ByVal empcodigo As Long) As DataTable
        cnn = New SqlConnection
        ser = New BD.ABD
        cnn = ser.Abrir
        Try
            sql = ""
            ' The join with FACTURACOBRAR repeats the sale once per installment, so MAX picks the
            ' per-sale values and SUM adds the balances: two installments with SALDOCUOTA 150 and
            ' 250 give SALDO 400. IMPORTE is gravada + IVA + exenta - descuento, for example 1000
            ' + 100 + 0 - 50 = 1050. MIN is applied to FECHAVCTO before conversion, so the
            ' earliest due date is chosen by date and not by text. A sale with no installment rows
            ' yields no row at all. Style 103 formats dates as dd/mm/yyyy.
            sql = "SELECT MAX(RTRIM(CL.NUMCLIENTE)) AS NUMCLIENTE, MAX(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, MAX(V.CODVENTA) AS CODVENTA, MAX(RTRIM(S.NUMSUCURSAL)) AS NUMSUCURSAL, MAX(RTRIM(S.DESSUCURSAL)) AS DESSUCURSAL, " & _
                    " MAX(M.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
                    " MAX(V.COTIZACION1) AS COTIZACION, MAX(CONVERT(VARCHAR(140),V.FECHAVENTA,103)) AS FECHAMOVIMIENTO, " & _
                    " MAX(CONVERT(VARCHAR(10),V.FECGRA,103)) AS FECHAGRABACION, " & _
                    " MAX(Z.CODZONA) AS CODZONA, MAX(RTRIM(Z.NUMZONA)) AS NUMZONA, " & _
                    " MAX(Z.CODCIUDAD) AS CODCIUDAD, " & _
                    " MAX(RTRIM(Z.DESZONA)) AS DESZONA, " & _
                    " MAX(RTRIM(C.NUMCIUDAD)) AS NUMCIUDAD, MAX(RTRIM(C.DESCIUDAD)) AS DESCIUDAD, " & _
                    " MAX(RTRIM(VE.NUMVENDEDOR))AS NUMVENDEDOR, MAX(RTRIM(VE.DESVENDEDOR)) AS DESVENDEDOR, " & _
                    " ISNULL((SELECT MAX(RTRIM(DE.NUMEROPLANILLA)) FROM DOCUMENTOSENTREGADOS DE WHERE DE.CODVENTA=V.CODVENTA),'') AS NUMEROPLANILLA, " & _
                    " ISNULL((SELECT MAX(DE.FECGRA) FROM DOCUMENTOSENTREGADOS DE WHERE DE.CODVENTA=V.CODVENTA),'') AS FECGRA, ISNULL((SELECT MAX(RTRIM(DE.RENDIDO)) FROM DOCUMENTOSENTREGADOS DE WHERE DE.CODVENTA=V.CODVENTA),'') AS RENDIDO, " & _
                    " ISNULL((SELECT MAX(RTRIM(TC.NUMTIPOCOMPRO)) FROM TIPOCOMPROBANTE TC, DOCUMENTOSENTREGADOS DE WHERE DE.CODCOMPROBANTE=TC.CODCOMPROBANTE AND DE.CODVENTA=V.CODVENTA),'') AS NUMTIPOCOMPROPLANILLA, " & _
                    " ISNULL((SELECT MAX(RTRIM(TC.DESCOMPROBANTE)) FROM TIPOCOMPROBANTE TC, DOCUMENTOSENTREGADOS DE WHERE DE.CODCOMPROBANTE=TC.CODCOMPROBANTE AND DE.CODVENTA=V.CODVENTA),'') AS DESCOMPROBANTEPLANILLA, " & _
                    " ISNULL((SELECT MAX(RTRIM(C.NUMCOBRADOR)) FROM COBRADOR C, DOCUMENTOSENTREGADOS DE WHERE DE.CODCOBRADOR=C.CODCOBRADOR AND DE.CODVENTA=V.CODVENTA),'') AS NUMCOBRADOR, " & _
                    " ISNULL((SELECT MAX(RTRIM(C.DESCOBRADOR)) FROM COBRADOR C, DOCUMENTOSENTREGADOS DE WHERE DE.CODCOBRADOR=C.CODCOBRADOR AND DE.CODVENTA=V.CODVENTA),'') AS DESCOBRADOR, " & _
                    " MAX(V.NUMVENTA) AS NUNVENTA, " & _
                    " SUM(FC.SALDOCUOTA) AS SALDO, " & _
                    " CONVERT(VARCHAR(10),MIN(FC.FECHAVCTO),103) AS FECHAVENCIMIENTO, MAX((V.TOTALGRAVADA + V.TOTALIVA + V.TOTALEXENTA - TOTALDESCUENTO)) AS IMPORTE" & _
                    " FROM VENTAS V, CLIENTES CL, SUCURSAL S, MONEDA M, ZONA Z, CIUDAD C, VENDEDOR VE, FACTURACOBRAR FC " & _
                    " WHERE V.CODCLIENTE = CL.CODCLIENTE And S.CODSUCURSAL = V.CODSUCURSAL AND M.CODMONEDA=V.CODMONEDA AND CL.CODZONA=Z.CODZONA AND Z.CODCIUDAD=C.CODCIUDAD " & _
                    " AND CL.CODVENDEDOR=VE.CODVENDEDOR AND FC.CODVENTA=V.CODVENTA AND V.CODEMPRESA =" & empcodigo & " AND V.CODVENTA =" & codventa & _
                    " GROUP BY V.CODVENTA"

            ' Fill errors are shown and the DataTable created here is still returned, possibly
            ' empty.
            Try
                da = New SqlDataAdapter(sql, cnn)
                dt = New DataTable
                da.Fill(dt)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            Return dt
        Catch ex1 As System.ExecutionEngineException
            MsgBox(ex1.ToString)
        Finally
            ' Cerrar runs after the Return value has been evaluated, so the caller receives a
            ' filled table on a connection already handed back.
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Same summary as the method above, but the sheet number, date, comprobante type and collector
    ''' come from DOCUMENTOSDEVUELTOS, and there is no RENDIDO column. The other columns keep the
    ''' same names, so the same row-reading code can serve both.
    ''' </summary>
    Public Function DtCargarDetalleConsultaDebitosClientes1(ByVal codventa As Long, ByVal empcodigo As Long) As DataTable
        cnn = New SqlConnection
        ser = New BD.ABD
        cnn = ser.Abrir
        Try
            sql = ""
            sql = "SELECT MAX(RTRIM(CL.NUMCLIENTE)) AS NUMCLIENTE, MAX(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, MAX(V.CODVENTA) AS CODVENTA, MAX(RTRIM(S.NUMSUCURSAL)) AS NUMSUCURSAL, MAX(RTRIM(S.DESSUCURSAL)) AS DESSUCURSAL, " & _
                    "MAX(M.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS DESMONEDA, " & _
                    " MAX(V.COTIZACION1) AS COTIZACION, MAX(CONVERT(VARCHAR(140),V.FECHAVENTA,103)) AS FECHAMOVIMIENTO, " & _
                    " MAX(CONVERT(VARCHAR(10),V.FECGRA,103)) AS FECHAGRABACION, " & _
                    " MAX(Z.CODZONA) AS CODZONA, MAX(RTRIM(Z.NUMZONA)) AS NUMZONA, " & _
                    "MAX(Z.CODCIUDAD) AS CODCIUDAD, " & _
                    "MAX(RTRIM(Z.DESZONA)) AS DESZONA, " & _
                    "MAX(RTRIM(C.NUMCIUDAD)) AS NUMCIUDAD, MAX(RTRIM(C.DESCIUDAD)) AS DESCIUDAD, " & _
                    "MAX(RTRIM(VE.NUMVENDEDOR))AS NUMVENDEDOR, MAX(RTRIM(VE.DESVENDEDOR)) AS DESVENDEDOR, " & _
                    "ISNULL((SELECT MAX(RTRIM(DE.NUMEROPLANILLA)) FROM DOCUMENTOSDEVUELTOS DE WHERE DE.CODVENTA=V.CODVENTA),'') AS NUMEROPLANILLA, " & _
                    "ISNULL((SELECT MAX(DE.FECGRA) FROM DOCUMENTOSDEVUELTOS DE WHERE DE.CODVENTA=V.CODVENTA),'') AS FECGRA, " & _
                    "ISNULL((SELECT MAX(RTRIM(TC.NUMTIPOCOMPRO)) FROM TIPOCOMPROBANTE TC, DOCUMENTOSDEVUELTOS DE WHERE DE.CODCOMPROBANTE=TC.CODCOMPROBANTE AND DE.CODVENTA=V.CODVENTA),'') AS NUMTIPOCOMPROPLANILLA, " & _
                    "ISNULL((SELECT MAX(RTRIM(TC.DESCOMPROBANTE)) FROM TIPOCOMPROBANTE TC, DOCUMENTOSDEVUELTOS DE WHERE DE.CODCOMPROBANTE=TC.CODCOMPROBANTE AND DE.CODVENTA=V.CODVENTA),'') AS DESCOMPROBANTEPLANILLA, " & _
                    "ISNULL((SELECT MAX(RTRIM(C.NUMCOBRADOR)) FROM COBRADOR C, DOCUMENTOSDEVUELTOS DE WHERE DE.CODCOBRADOR=C.CODCOBRADOR AND DE.CODVENTA=V.CODVENTA),'') AS NUMCOBRADOR, " & _
                    "ISNULL((SELECT MAX(RTRIM(C.DESCOBRADOR)) FROM COBRADOR C, DOCUMENTOSDEVUELTOS DE WHERE DE.CODCOBRADOR=C.CODCOBRADOR AND DE.CODVENTA=V.CODVENTA),'') AS DESCOBRADOR, " & _
                    "MAX(V.NUMVENTA) AS NUNVENTA, " & _
                    "SUM(FC.SALDOCUOTA) AS SALDO, " & _
                    "CONVERT(VARCHAR(10),MIN(FC.FECHAVCTO),103) AS FECHAVENCIMIENTO, MAX((V.TOTALGRAVADA + V.TOTALIVA + V.TOTALEXENTA - TOTALDESCUENTO)) AS IMPORTE" & _
                    " FROM VENTAS V, CLIENTES CL, SUCURSAL S, MONEDA M, ZONA Z, CIUDAD C, VENDEDOR VE, FACTURACOBRAR FC" & _
                    " WHERE V.CODCLIENTE = CL.CODCLIENTE And S.CODSUCURSAL = V.CODSUCURSAL AND M.CODMONEDA=V.CODMONEDA AND CL.CODZONA=Z.CODZONA AND Z.CODCIUDAD=C.CODCIUDAD " & _
                    " AND CL.CODVENDEDOR=VE.CODVENDEDOR AND FC.CODVENTA=V.CODVENTA AND V.CODEMPRESA =" & empcodigo & " AND V.CODVENTA =" & codventa & _
                    " GROUP BY V.CODVENTA "

            Try
                da = New SqlDataAdapter(sql, cnn)
                dt = New DataTable
                da.Fill(dt)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            Return dt
        Catch ex1 As System.ExecutionEngineException
            MsgBox(ex1.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Lists the collections applied to the installments of one sale. The join through
    ''' FACTURAAFECTADA matches installment, sale, collection, currency and collection form, so a
    ''' receipt covering two installments of the same sale gives two rows. A null IMPORTERECIBO
    ''' comes back as 0. The caller owns the returned reader and must close it to release the
    ''' connection.
    ''' </summary>
    Public Function DrCargarGrillaPagos(ByVal codventa As Long, ByVal empcodigo As Long) As SqlDataReader
        cnn = New SqlConnection
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT CO.CODCOMPROBANTE AS CODCOMPROBANTE, CO.CODMONEDA AS CODMONEDA, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
              "RTRIM(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CONVERT(VARCHAR(10), CO.FECHACOBRO, 103) AS FECHACOBRO, ISNULL(CO.IMPORTERECIBO,0) AS IMPORTERECIBO" & _
              " FROM TIPOCOMPROBANTE TC, COBRANZAS CO, FACTURACOBRAR FC, VENTAS V, FACTURAAFECTADA FA" & _
              " WHERE CO.CODCOMPROBANTE = TC.CODCOMPROBANTE AND FC.CODNUMEROCUOTA=FA.CODNUMEROCUOTA AND FC.CODVENTA = FA.CODVENTA" & _
              " And CO.CODCOBRANZA = FA.CODCOBRANZA AND CO.MON_CODMONEDA=FA.CODMONEDA AND CO.CODFORCOBRO=FA.CODFORCOBRO AND V.CODVENTA=FC.CODVENTA AND V.CODVENTA =" & codventa & " "
        cmd = New SqlCommand(sql, cnn)
        ' The reader is returned open. Closing it closes this connection.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function
    ''' <summary>
    ''' Returns the delivery and return sheets of one sale in a single list, so the history of where
    ''' the document went can be shown in date order.
    ''' </summary>
    Public Function DrCargarGrillaMovimiento(ByVal codventa As Long, ByVal empcodigo As Long) As SqlDataReader
        cnn = New SqlConnection
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' UNION ALL keeps identical rows from both tables. The ORDER BY applies to the whole union
        ' and uses the raw FECHAPLANILLA as FECHAORDEN, because the dd/mm/yyyy text would sort by
        ' day first.
        sql = "SELECT DE.CODCOMPROBANTE AS CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
              "RTRIM(DE.NUMEROPLANILLA) AS NUMEROPLANILLA, CONVERT(VARCHAR(10),DE.FECHAPLANILLA,103) AS FECHAPLANILLA, DE.FECHAPLANILLA AS FECHAORDEN" & _
              " FROM DOCUMENTOSENTREGADOS DE, TIPOCOMPROBANTE TC WHERE DE.CODCOMPROBANTE = TC.CODCOMPROBANTE And DE.CODVENTA =" & codventa & " AND DE.CODEMPRESA =" & empcodigo & _
              " UNION ALL" & _
              " SELECT DD.CODCOMPROBANTE AS CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
              "RTRIM(DD.NUMEROPLANILLA) AS NUMEROPLANILLA, CONVERT(VARCHAR(10),DD.FECHAPLANILLA,103) AS FECHAPLANILLA, DD.FECHAPLANILLA AS FECHAORDEN" & _
              " FROM DOCUMENTOSDEVUELTOS DD, TIPOCOMPROBANTE TC WHERE DD.CODCOMPROBANTE=TC.CODCOMPROBANTE AND DD.CODVENTA =" & codventa & " AND DD.CODEMPRESA =" & empcodigo & _
              " ORDER BY FECHAORDEN "
        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function
    ''' <summary>
    ''' Finds a sale by comprobante type and sale number within the company and returns its
    ''' currency, balance, sale code and customer. GROUP BY V.CODVENTA yields one row per matching
    ''' sale. If nothing matches, the table has no rows.
    ''' </summary>
    Public Function DsCargarDatos(ByVal empcodigo As Long, ByVal codcomprobante As Long, ByVal numero As String) As DataSet
        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' ISNULL turns a SUM over only null SALDOCUOTA values into 0. A sale without installment
        ' rows is still dropped by the inner join.
        sql = "SELECT MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(M.CODMONEDA) AS CODMONEDA, ISNULL(SUM(FC.SALDOCUOTA),0) AS SALDO," & _
              "MAX(V.CODVENTA) AS CODVENTA, MAX(RTRIM(C.NUMCLIENTE)) AS NUMCLIENTE, MAX(RTRIM(C.APELLIDO) + ' ' + RTRIM(C.NOMBRE)) AS CLIENTE" & _
              " FROM MONEDA M, VENTAS V, FACTURACOBRAR FC, CLIENTES C" & _
              " WHERE V.CODMONEDA = M.CODMONEDA And FC.CODVENTA = V.CODVENTA And V.CODCOMPROBANTE =" & codcomprobante & " And V.NUMVENTA =@numero AND C.CODCLIENTE=V.CODCLIENTE AND V.CODEMPRESA =" & empcodigo & _
              " GROUP BY V.CODVENTA "
        da = New SqlDataAdapter(sql, cnn)
        ' A Nothing number is sent as an empty string, so the query runs and matches no sale
        ' instead of failing on a missing parameter value.
        da.SelectCommand.Parameters.AddWithValue("@numero", If(numero, ""))
        ds = New DataSet
        ' Query errors reach the caller after the connection is closed.
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Returns one row per line of a delivery sheet, with the sale, currency, amount and customer
    ''' for each line.
    ''' </summary>
    Public Function DrCargarDetalleDocumentosEntregados(ByVal codcomprobante As Long, ByVal numeroplanilla As String, ByVal empcodigo As Long) As SqlDataReader
        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' Only the sheet of the given company is read.
        sql = "SELECT RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, TC.CODCOMPROBANTE AS CODCOMPROBANTE, V.NUMVENTA AS NUMVENTA, V.CODVENTA AS CODVENTA, M.CODMONEDA AS CODMONEDA, M.NUMMONEDA AS NUMMONEDA, " & _
              "ISNULL(DE.IMPORTE,0) AS IMPORTE, RTRIM(C.NUMCLIENTE) AS NUMCLIENTE, RTRIM(C.APELLIDO) + ' ' + RTRIM(C.NOMBRE) AS CLIENTE" & _
              " FROM TIPOCOMPROBANTE TC, VENTAS V, MONEDA M, DOCUMENTOSENTREGADOS DE, CLIENTES C" & _
              " WHERE V.CODMONEDA=M.CODMONEDA AND TC.CODCOMPROBANTE=V.CODCOMPROBANTE AND DE.CODVENTA=V.CODVENTA AND C.CODCLIENTE=V.CODCLIENTE " & _
              " AND DE.CODCOMPROBANTE =" & codcomprobante & " AND DE.NUMEROPLANILLA =@numeroplanilla AND DE.CODEMPRESA =@empcodigo"
        cmd = New SqlCommand(sql, cnn)
        cmd.Parameters.AddWithValue("@numeroplanilla", If(numeroplanilla, ""))
        cmd.Parameters.AddWithValue("@empcodigo", empcodigo)
        ' The reader is returned open on the connection opened above. Closing it closes the
        ' connection.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function
    ''' <summary>
    ''' Reads the header data of one delivery sheet: comprobante type, date, collector and RENDIDO.
    ''' With no grouping, each line of the sheet yields its own row, and the inner join with
    ''' COBRADOR drops lines whose collector has no match.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal Codigo_de_Busqueda As Long, ByVal Codigo_de_Busqueda1 As Long, ByVal EmpCodigo As Long) As DataSet
        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, CONVERT(VARCHAR(10),DE.FECHAPLANILLA,103) AS FECHAPLANILLA, " & _
              "DE.CODCOBRADOR AS CODCOBRADOR, RTRIM(C.NUMCOBRADOR) AS NUMCOBRADOR, RTRIM(C.DESCOBRADOR) AS DESCOBRADOR, DE.RENDIDO AS RENDIDO" & _
              " FROM TIPOCOMPROBANTE TC, DOCUMENTOSENTREGADOS DE, COBRADOR C" & _
              " WHERE DE.CODCOMPROBANTE = TC.CODCOMPROBANTE AND C.CODCOBRADOR=DE.CODCOBRADOR AND DE.CODCOMPROBANTE =" & Codigo_de_Busqueda & " AND DE.NUMEROPLANILLA =" & Codigo_de_Busqueda1 & " AND DE.CODEMPRESA =" & EmpCodigo & " "
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        ' Fill errors are not caught here; Finally closes the connection, then the exception
        ' reaches the caller.
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Looks up one column of any table for a given value within a company and returns it trimmed.
    ''' Column and table names are joined into the SQL text as given, so they must be valid
    ''' identifiers. Only the searched value and the company go in as parameters.
    ''' </summary>
    Public Function rango2(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String, ByVal codigo_empresa As Long, ByVal condicion As String) As String
        'CARGA EL CODIGO DEL RANGO
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT rtrim(" & nombre_campo & ") AS rango2 FROM " & nombre_tabla & " where " & campo_buscado & " = @variable_ingresada and codempresa = @codigo_empresa "
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@variable_ingresada", If(variable_ingresada, ""))
            cmd.Parameters.AddWithValue("@codigo_empresa", codigo_empresa)
            ' This reader is opened without CloseConnection, which is why the connection is closed
            ' explicitly in the inner Finally.
            dr = cmd.ExecuteReader
            Try
                ' The result of Read is not checked. When no row matches, or the stored value is
                ' NULL, reading rango2 throws, and the Catch returns 0, which becomes the string
                ' "0".
                dr.Read()
                rango2 = dr("rango2")
            Catch
                rango2 = 0
            Finally
                dr.Close()
                cnn.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
            ' If building or running the command throws before a reader exists, only this outer
            ' Finally runs and the exception propagates to the caller.
            ser.Cerrar(cnn)
        End Try
    End Function
End Class
