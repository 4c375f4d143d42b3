Imports tsl5.Datos
Imports System.Windows
Imports System.Data.Objects
Imports DevExpress.Xpf.Core

Public Class FuncionesDinamicas
    Public Shared Sub Salir(VentanaContenedor As Window, OtrosParametros As String)
        ' Ends the process with exit code 0 at once; neither parameter is used.
        Environment.Exit(0)
    End Sub

    Public Shared Function AbrirAplicacion(Tipo As String, VentanaContenedor As dxwInicio, OtrosParametros As String) As Object
        Try
            Dim tipoap As Type
            tipoap = tsl5.Utilidades.FindType(Tipo)
            Dim ap As Object
            ' The type is resolved by name and built through its public parameterless constructor;
            ' an unknown type or a missing constructor throws, which the Catch reports before
            ' returning Nothing.
            ap = tipoap.GetConstructor(New Type() {}).Invoke(New Object() {})
            ' Passing the Object to the tsUserControl parameter converts it, so an instance of any
            ' other type fails here and also lands in the Catch.
            AbrirAP(ap, OtrosParametros)
            Return ap
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Atención")
            Return Nothing
        End Try
    End Function

    Friend Shared Sub AbrirAP(uc As tsWPF.tsUserControl, OtrosParametros As String)
        ' Opens the control in a tab, handing Comun.Diseño and Comun.ErrorNoControladoAp as
        ' callbacks.
        uc.AbreAplicacionEnPestaña(Comun.dg, True, Nothing, AddressOf Comun.Diseño, AddressOf Comun.ErrorNoControladoAp, OtrosParametros)
    End Sub

End Class
