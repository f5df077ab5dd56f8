Namespace CapaNegocio
    ''' <summary>
    ''' Encabezado de una salida especial (salidasespeciales1_2000).
    ''' </summary>
    Public Class SalidasEspeciales
        Public Property Numero As String
        Public Property Mes As String
        Public Property Anulado As Boolean
        Public Property Fecha As Date
        Public Property PlanProd As String
        ''' <summary>
        ''' PuestoTrabajo, Cliente and Vendedor are the columns this header has beyond the entry
        ''' header; they are sent as NULL when left as Nothing.
        ''' </summary>
        Public Property PuestoTrabajo As String
        Public Property CodigoProd As String
        Public Property CuentaDebito As String
        Public Property CuentaCredito As String
        Public Property Documento As String
        Public Property Valor As Double
        Public Property Bodega As String
        Public Property Espera As Integer
        Public Property FechaCreacion As Date
        Public Property ClaveUsuario As String
        Public Property Observaciones As String
        Public Property Cliente As String
        Public Property Vendedor As String
        Public Property NumeroDocumentoEspera As String
        Public Property Zona As String

        Public Sub InsertarEncabezado()
            ' Each listed property is read by name and bound as @name, so a new column must be
            ' added both as a property and to this list. A name missing from the class throws
            ' MissingMemberException at run time and nothing is inserted.
            Conectar.Insertar("salidasespeciales1_2000", Me, "Numero,Mes,Anulado,Fecha,PlanProd,PuestoTrabajo,CodigoProd,CuentaDebito,CuentaCredito,Documento,Valor,Bodega,Espera,FechaCreacion,ClaveUsuario,Observaciones,Cliente,Vendedor,NumeroDocumentoEspera,Zona")
        End Sub
    End Class
End Namespace
