''' <summary>
''' The jobs of SentRangoVendedor, as a caller uses them, against the SQL Server stand-in of stubs/,
''' started once with src/esquema.sql and examples/datos.sql. Each test works on its own seller and
''' voucher type, and audits with its own user code.
''' </summary>
Public Class PruebasSentRangoVendedor
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own SentRangoVendedor,
    ''' while all tests share the one database.
    ''' </summary>
    ReadOnly sent As New SentRangoVendedor.SentRangoVendedor

    Shared Sub New()
        ' The shared constructor runs once per process, so the listener binds port 14331 only
        ' once; a second Iniciar on the same port would fail in TcpListener.Start.
        ServidorTds.Iniciar(14331, {"esquema.sql", "datos.sql"})
    End Sub

    ''' <summary>The first row of the query, its values joined with "|"; Nothing when there is none.</summary>
    Shared Function Fila(ByVal sql As String) As String
        Dim ser As New BD.ABD
        Dim tabla As New DataTable
        Dim cnn = ser.Abrir
        Call New SqlDataAdapter(sql, cnn).Fill(tabla)
        ser.Cerrar(cnn)
        ' ItemArray values are joined through their text, so a DBNull shows as an empty piece
        ' between the bars.
        Return If(tabla.Rows.Count = 0, Nothing, String.Join("|", tabla.Rows(0).ItemArray))
    End Function

    <Fact>
    Sub DsRecorrerCodigo_DevuelveLosVendedoresDeLaEmpresa()
        Dim filas = sent.DsRecorrerCodigo(1).Tables(0).Rows.Cast(Of DataRow)
        Assert.Equal({"0010|10", "0011|11", "0012|12"}, filas.Select(Function(f) String.Join("|", f.ItemArray)))
    End Sub

    <Fact>
    Sub DsRecorrerDescripcionVendedor_DevuelveElVendedorConSuSucursal()
        Dim fila = sent.DsRecorrerDescripcionVendedor(10, 1).Tables(0).Rows(0)
        Assert.Equal("0010|Ana Gómez|001 Casa Central|10|001-001", String.Join("|", fila.ItemArray))
    End Sub

    <Fact>
    Sub DsRecorrerDescripcionVendedor_SinSucursalNoDevuelveFilaYSinPuntoDevuelveVacio()
        Assert.Equal(0, sent.DsRecorrerDescripcionVendedor(11, 1).Tables(0).Rows.Count)
        ' Seller 11 has no branch, so the query returns no row. Seller 12 has a branch but no
        ' point, and that point comes back as "" rather than DBNull.
        Assert.Equal("", sent.DsRecorrerDescripcionVendedor(12, 1).Tables(0).Rows(0)("PUNTOEXPEDISION"))
    End Sub

    <Fact>
    Sub DsRecorrerDescripcion_DevuelveElTipoDeComprobante()
        Assert.Equal("2|Recibo", String.Join("|", sent.DsRecorrerDescripcion("2", 1).Tables(0).Rows(0).ItemArray))
    End Sub

    <Fact>
    Sub DsRecorrerDescripcion_ConNothingNoFalla()
        ' A Nothing code must give an empty table instead of throwing.
        Assert.Equal(0, sent.DsRecorrerDescripcion(Nothing, 1).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Sub Insertar_GuardaElRangoYSuAuditoria()
        Assert.True(sent.Insertar(1, 1, "10", 1, 1, 500, 0, 101, "001-001", "87654321", "31/12/2027", "1/1/2027"))
        ' The dates are read back through CONVERT(..., 103), so "1/1/2027" returning as
        ' "01/01/2027" shows that the single-digit form was stored as a date.
        Assert.Equal("1|101|1|500|0|001-001|87654321|31/12/2027|01/01/2027", Fila("SELECT CODSUCURSAL, CODUSUARIO, RANGO1, RANGO2, ULTIMO, PUNTOEXPEDISION, NROTIMBRADO, CONVERT(VARCHAR(10), FECHAVALIDEZ, 103), CONVERT(VARCHAR(10), FECHAINICIOVALIDEZ, 103) FROM RANGOVENDEDOR WHERE CODEMPRESA = 1 AND CODVENDEDOR = 10 AND CODCOMPROBANTE = 1"))
        ' DESCRIPCION2 is the voucher description followed by Desde, RANGO1, HASTA, RANGO2, ULTIMO
        ' NRO and ULTIMO, with no spaces: Factura Contado, 1, 500 and 0 give "Factura
        ' ContadoDesde1HASTA500ULTIMO NRO0".
        Assert.Equal("Rango Vendedor|Casa Central|Factura ContadoDesde1HASTA500ULTIMO NRO0|1|0|0|1", Fila("SELECT MODULO, DESCRIPCION1, DESCRIPCION2, ALTA, MODIFICACION, BAJA, CODEMPRESA FROM AUDITORIA WHERE CODUSUARIO = 101"))
    End Sub

    <Fact>
    Sub Insertar_RangoExistenteDevuelveFalseSinSegundaAuditoria()
        Assert.True(sent.Insertar(1, 1, "10", 2, 1, 100, 0, 102, "", "", "", ""))
        ' The same company, branch, seller and voucher with another range gives False. The first
        ' range (1 to 100) is kept, and only one audit row exists for user 102.
        Assert.False(sent.Insertar(1, 1, "10", 2, 101, 200, 0, 102, "", "", "", ""))
        Assert.Equal("100", Fila("SELECT RANGO2 FROM RANGOVENDEDOR WHERE CODVENDEDOR = 10 AND CODCOMPROBANTE = 2"))
        Assert.Equal("1", Fila("SELECT COUNT(*) FROM AUDITORIA WHERE CODUSUARIO = 102"))
    End Sub

    <Fact>
    Sub ExisteDetRec_AntesYDespuesDeInsertarYEliminar()
        Assert.False(sent.ExisteDetRec(12, 1, 1))
        ' Seller 12 with voucher 1 is used only here; Modificar uses seller 12 with voucher 2, so
        ' the two tests do not touch each other's rows.
        Assert.True(sent.Insertar(1, 1, "12", 1, 1, 50, 0, 103, "", "", "", ""))
        Assert.True(sent.ExisteDetRec(12, 1, 1))
        Assert.True(sent.Eliminar(1, 1, "12", 1, 1, 50, 0, 103))
        Assert.False(sent.ExisteDetRec(12, 1, 1))
    End Sub

    <Fact>
    Sub Modificar_CambiaElRangoYLoAudita()
        Assert.True(sent.Insertar(1, 1, "12", 2, 1, 50, 0, 104, "001-001", "111", "31/12/2026", "01/01/2026"))
        Assert.True(sent.Modificar(1, 12, 2, 51, 900, 60, 104, 1, "001-002", "222", "30/06/2028", "01/07/2027"))
        Assert.Equal("51|900|60|001-002|222|30/06/2028|01/07/2027", Fila("SELECT RANGO1, RANGO2, ULTIMO, PUNTOEXPEDISION, NROTIMBRADO, CONVERT(VARCHAR(10), FECHAVALIDEZ, 103), CONVERT(VARCHAR(10), FECHAINICIOVALIDEZ, 103) FROM RANGOVENDEDOR WHERE CODEMPRESA = 1 AND CODVENDEDOR = 12 AND CODCOMPROBANTE = 2"))
        ' The filter MODIFICACION = 1 skips the insert's own audit row, which has the same user,
        ' 104.
        Assert.Equal("Casa Central|ReciboDesde51HASTA900ULTIMO NRO60|0|1|0", Fila("SELECT DESCRIPCION1, DESCRIPCION2, ALTA, MODIFICACION, BAJA FROM AUDITORIA WHERE CODUSUARIO = 104 AND MODIFICACION = 1"))
    End Sub

    <Fact>
    Sub Eliminar_BorraElRangoYLoAudita()
        Assert.True(sent.Insertar(1, 1, "11", 1, 1, 50, 0, 105, "", "", "", ""))
        Assert.True(sent.Insertar(2, 2, "11", 1, 1, 50, 0, 105, "", "", "", ""))
        Assert.True(sent.Eliminar(1, 1, "11", 1, 1, 50, 0, 105))
        ' Eliminar removes only the range whose first two arguments are 1, 1. The one inserted
        ' under 2, 2 for the same seller and voucher is still there.
        Assert.False(sent.ExisteDetRec(11, 1, 1))
        Assert.True(sent.ExisteDetRec(11, 2, 1))
        Assert.Equal("Casa Central|Factura ContadoDesde1HASTA50ULTIMO NRO0|0|0|1", Fila("SELECT DESCRIPCION1, DESCRIPCION2, ALTA, MODIFICACION, BAJA FROM AUDITORIA WHERE CODUSUARIO = 105 AND BAJA = 1"))
    End Sub

    <Fact>
    Sub CargarDetNumeroRecibo_ListaLosRangosDelVendedor()
        Dim filas = sent.CargarDetNumeroRecibo(2, 20).Tables(0).Rows
        Assert.Equal(1, filas.Count)
        ' The range of seller 20 in company 2 comes from datos.sql, not from any test, so it stays
        ' fixed whatever order the tests run in.
        Assert.Equal("3|1|Factura|1|1000|25|001-001|12345678|31/12/2026|2|20|01/01/2026", String.Join("|", filas(0).ItemArray))
    End Sub
End Class
