Namespace CapaNegocio
    ''' <summary>
    ''' Encabezado de un traslado entre bodegas (trasladosbodegas1_2000).
    ''' </summary>
    Public Class TrasladosBodegas
        Public Property Numero As String
        Public Property Mes As String
        Public Property Anulado As Boolean
        Public Property Fecha As Date
        Public Property Bodega As String
        Public Property BodegaHacia As String
        Public Property Documento As String
        Public Property Valor As Double
        Public Property Nit As String
        Public Property Espera As Integer
        Public Property FechaCreacion As Date
        Public Property ClaveUsuario As String
        Public Property Observaciones As String
        Public Property NumeroDocumentoEspera As String
        Public Property Zona As String

        ''' <summary>
        ''' Binds each listed property by name through Conectar.Insertar, so every name must be a
        ''' property here and a column of trasladosbodegas1_2000. Nothing strings go in as NULL,
        ''' unset dates as Date.MinValue and unset numbers as 0. Inside an open Transacciones block
        ''' the insert is undone with the rest on Cancelar.
        ''' </summary>
        Public Sub InsertarEncabezado()
            Conectar.Insertar("trasladosbodegas1_2000", Me, "Numero,Mes,Anulado,Fecha,Bodega,BodegaHacia,Documento,Valor,Nit,Espera,FechaCreacion,ClaveUsuario,Observaciones,NumeroDocumentoEspera,Zona")
        End Sub
    End Class
End Namespace
