Imports Microsoft.VisualBasic

''' <summary>
''' Holds one user's stored record as filled by getDerechos. CUsuario reads derecho and the two
''' database names from it.
''' </summary>
Friend Class CUsuarioService
    Public empresa As String
    Public ID As String
    Public usuario As String
    Public contrasenya As String
    ''' <summary>
    ''' Slash-separated key=value entries. Only the entry whose key is contajunfor with the value
    ''' "*" grants access.
    ''' </summary>
    Public derecho As String
    Public empEjercicio As Integer
    Public fch_alta As Date
    Public fch_ultimo_acceso As Date

    ''' <summary>
    ''' File names that are appended directly to a database folder path without a separator.
    ''' </summary>
    Public basedeDatosConta As String
    Public basedeDatosFra As String

    Public Extra2 As Object
    Public Extra3 As Object
    Public Extra4 As Object
    Public Extra5 As Object

    Public config As String

    Public bTodoContaCynebex As Boolean
    Public bTodoFraCynebex As Boolean
    Public bBorreSubCtas As Boolean
    Public bConsultaDiarios As Boolean
    Public bConsultaInformes As Boolean
    Public bConsultaBalances As Boolean
    Public bConsultaFacturas As Boolean
    Public bBorreFacturas As Boolean
    Public bModFacturas As Boolean
    Public bModDiarios As Boolean

End Class
