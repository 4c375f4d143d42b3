' Entities made from the staff of the Recaudacion database (TblPersonal, by NTrafico).
Namespace bdVelsaNor
    Partial Public Class entidades
        ' Creates and saves the entity of type TipoEntidad (an enumeraciones Codigo) for the staff member whose
        ' NTrafico is idOrigen, and adds it to ents.
        Public Shared Function CrearEntidad(bd As velsanorEntities, bdRecaud As bdRecaudacion.RecaudacionEntities, idOrigen As Integer?, TipoEntidad As String, ents As List(Of entidades)) As entidades
            Dim n = CShort(idOrigen.Value)
            Dim p = bdRecaud.TblPersonal.FirstOrDefault(Function(x) x.NTrafico = n)
            If p Is Nothing Then Throw New Exception("No existe el número " & n & " en el personal de Recaudación.")
            Dim e As New entidades With {.Nombre = p.Apellidos & ", " & p.Nombre, .idEntidadOrigen = n,
                .idTipo = bd.enumeraciones.First(Function(x) x.Codigo = TipoEntidad).idEnumeracion}
            bd.entidades.AddObject(e)
            bd.SaveChanges()
            ents.Add(e)
            Return e
        End Function

        ' Brings the drivers (TIPENT.CONDUCTORES) in line with the staff that has a NTrafico: adds the missing
        ' ones and updates the names. An entity of another type already holding that origin is left alone.
        Public Shared Sub ActualizaConductores(cfgRecaudacion As tsl5.BBDD, cfgVelsanor As tsl5.BBDD)
            Using bdr = bdRecaudacion.Utilidades.NuevaConexion(cfgRecaudacion), bd = NuevaConexion(cfgVelsanor)
                Dim idTipo = bd.enumeraciones.First(Function(x) x.Codigo = "TIPENT.CONDUCTORES").idEnumeracion
                ' By origin; with repeated origins the lowest idEntidad wins, as in the reading's lookup.
                Dim porOrigen As New Dictionary(Of Integer, entidades)
                For Each e In bd.entidades.Where(Function(x) x.idEntidadOrigen.HasValue).OrderByDescending(Function(x) x.idEntidad).ToList
                    porOrigen(e.idEntidadOrigen.Value) = e
                Next
                For Each p In bdr.TblPersonal.Where(Function(x) x.NTrafico.HasValue).ToList
                    Dim e As entidades = Nothing, nombre = p.Apellidos & ", " & p.Nombre
                    If Not porOrigen.TryGetValue(p.NTrafico.Value, e) Then
                        e = New entidades With {.idTipo = idTipo, .idEntidadOrigen = p.NTrafico}
                        bd.entidades.AddObject(e)
                        porOrigen(p.NTrafico.Value) = e
                    End If
                    If e.idTipo = idTipo AndAlso e.Nombre <> nombre Then e.Nombre = nombre
                Next
                bd.SaveChanges()
            End Using
        End Sub
    End Class
End Namespace
