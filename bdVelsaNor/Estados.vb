' State values of the Integer columns Estado/Tipo/FormaInsercion; one value per concept across enums.
Namespace bdVelsaNor
    Public Module Estados
        ' recaudaciones.Estado / EstadoLectura: 0 normal, 1 discarded, 2 reconciled, errors from 3.
        Public Enum EstadosRecaudacion
            ''' <summary>
            ''' Ninguno and eNoLeida are two names for 0. VB allows such aliases, but Enum.ToString
            ''' on a shared value returns one of the names without saying which, so compare numbers
            ''' rather than names.
            ''' </summary>
            Ninguno = 0
            eNoLeida = 0
            Descartado = 1
            eDesestimadoDepositoInvalido = 1
            Conciliada = 2
            Liquidada = 2
            ''' <summary>
            ''' The error states run from 3 to 8 with no gaps, and ListaEstadosRecaudacion lists
            ''' each of them under its own description.
            ''' </summary>
            eErrorConductorNoExiste = 3
            eErrorFechaContableMenorFechaInicioCierre = 4
            eErrorFechaContableMayorFechaActual = 5
            eErrorPagoConfirmado = 6
            eErrorFechaContableNula = 7
            eErrorDepositosConRetiradas = 8
        End Enum

        ' liquidaciones.Estado: 0 counted, 1 discarded, 3 pending closure (blocks conformity).
        Public Enum EstadosLiquidacion
            ''' <summary>
            ''' Three names share 0, and pairs share 1 and 3. There is no member for 2 here; it sits
            ''' alone in EstadosLiquidaciones below.
            ''' </summary>
            Conformada = 0
            PdteRevision = 0
            Cerrado = 0
            Anulada = 1
            DESCARTADO = 1
            Pendiente = 3
            Cierre_Firmado_Gestor = 3
        End Enum

        ''' <summary>
        ''' This enum has one member, Conciliada = 2, the same number as
        ''' EstadosRecaudacion.Conciliada.
        ''' </summary>
        Public Enum EstadosLiquidaciones
            Conciliada = 2
        End Enum

        ' conciliaciones.Estado: 2 agreed; 11, 12, 13 as set by Comun.ProcesaConciliacion.
        Public Enum EstadosConciliacion
            ''' <summary>
            ''' Values 2 and 3 each have two names, and 9 and 10 are not used. The values 11 to 13
            ''' come after that gap.
            ''' </summary>
            CerradaSinDiferencias = 2
            Conforme = 2
            Facturada = 3
            Conciliación_facturada = 3
            Cobrado = 4
            ePreConciliado = 5
            PreviaRechazada_DarConformidad = 6
            PteConformidadConductor = 7
            ePendiente = 8
            SinLiquidacionesORecaudaciones = 11
            DiferenciaNoAceptada = 12
            eBloqueado = 13
        End Enum

        ' conciliaciones.ModoConciliacion: 0 automatic, Nothing not agreed.
        Public Enum ModosConciliacion
            ''' <summary>
            ''' This is the only member, so the automatic value 0 from the comment has no name in
            ''' this enum.
            ''' </summary>
            Manual = 1
        End Enum

        ''' <summary>
        ''' The values are 0 to 3 and then 10. ListaEstadosFacturaPendiente shows all five in this
        ''' order.
        ''' </summary>
        Public Enum EstadosFacturaPendiente
            PendienteFacturar = 0
            PrimeraFactura = 1
            NoFacturable = 2
            TieneComplicaciones = 3
            Facturada = 10
        End Enum

        ' recaudaciones.Tipo: manual deposits keep the default 0.
        Public Enum TipoRecaudacion
            ''' <summary>
            ''' Depositos filters on 0 and RetiradasEfectivo on 1 through velsanorEntities.DeTipo,
            ''' so eOtros rows appear in neither.
            ''' </summary>
            eDeposito = 0
            eRetiradaEfectivo = 1
            eOtros = 2
        End Enum

        ' FormaInsercion: 0 is manual entry.
        Public Enum FormasInsercion
            ''' <summary>
            ''' This is the only member, so the manual value 0 has no name.
            ''' </summary>
            eLectura = 1
        End Enum

        ' Item of the state combos (ValueMember id, DisplayMember Descripcion).
        Public Class ElementoLista
            Public Property id As Integer
            Public Property Descripcion As String
            ''' <summary>
            ''' Any string conversion of an item, such as a combo without DisplayMember, shows
            ''' Descripcion. An item whose Descripcion is unset gives Nothing.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return Descripcion
            End Function
        End Class

        ''' <summary>
        ''' The order of the pairs is the order the combo shows.
        ''' </summary>
        Public Function ListaEstadosFacturaPendiente() As List(Of ElementoLista)
            Return Lista(EstadosFacturaPendiente.PendienteFacturar, "Pendiente de facturar", EstadosFacturaPendiente.PrimeraFactura, "Primera factura",
                         EstadosFacturaPendiente.NoFacturable, "No facturable", EstadosFacturaPendiente.TieneComplicaciones, "Tiene complicaciones",
                         EstadosFacturaPendiente.Facturada, "Facturada")
        End Function

        Public Function ListaEstadosRecaudacion() As List(Of ElementoLista)
            ' The list mixes two enums. It covers 0 to 8 from EstadosRecaudacion and then
            ' Facturado = 9 from Enumerados, which works because Lista takes Object and CInts each
            ' value.
            Return Lista(EstadosRecaudacion.Ninguno, "Recaudado", EstadosRecaudacion.Descartado, "Descartado", EstadosRecaudacion.Conciliada, "Conciliada",
                         EstadosRecaudacion.eErrorConductorNoExiste, "Error: conductor no existe",
                         EstadosRecaudacion.eErrorFechaContableMenorFechaInicioCierre, "Error: fecha contable anterior al inicio de cierre",
                         EstadosRecaudacion.eErrorFechaContableMayorFechaActual, "Error: fecha contable posterior a la actual",
                         EstadosRecaudacion.eErrorPagoConfirmado, "Error: pago confirmado", EstadosRecaudacion.eErrorFechaContableNula, "Error: fecha contable nula",
                         EstadosRecaudacion.eErrorDepositosConRetiradas, "Error: depósitos con retiradas", Enumerados.EstadoRecaudacionEnum.Facturado, "Facturado")
        End Function

        Public Function ListaEstadosRetiradaEfectivo() As List(Of ElementoLista)
            ' The withdrawal list uses 0, 1, 8 and 10. The value 8 is borrowed from
            ' EstadosRecaudacion, so deposits and withdrawals share the same error number.
            Return Lista(Enumerados.EstadoRecaudacionEnum.Recaudado, "Pendiente de supervisar", Enumerados.EstadoRecaudacionEnum.Descartado, "Descartada",
                         EstadosRecaudacion.eErrorDepositosConRetiradas, "Error: depósitos con retiradas",
                         Enumerados.EstadoRecaudacionEnum.SupervisadoRetirada, "Supervisada")
        End Function

        ' Pairs value, description.
        Private Function Lista(ParamArray p() As Object) As List(Of ElementoLista)
            Dim l As New List(Of ElementoLista)
            ' Each value sits at an even index and its description follows it. An odd number of
            ' arguments throws IndexOutOfRangeException at the last value, and no arguments give
            ' an empty list.
            For i = 0 To p.Length - 1 Step 2
                l.Add(New ElementoLista With {.id = CInt(p(i)), .Descripcion = CStr(p(i + 1))})
            Next
            Return l
        End Function
    End Module

    ''' <summary>
    ''' Recaudado and Descartado repeat 0 and 1 of EstadosRecaudacion. Facturado (9) and
    ''' SupervisadoRetirada (10) exist only here.
    ''' </summary>
    Public Class Enumerados
        ' recaudaciones.Estado, same values as Estados.EstadosRecaudacion.
        Public Enum EstadoRecaudacionEnum
            Recaudado = 0
            Descartado = 1
            Facturado = 9
            SupervisadoRetirada = 10
        End Enum
    End Class
End Namespace
