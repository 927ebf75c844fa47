''' <summary>
''' The service's settings, each read from appSettings under the property's own name when the object
''' is made. A setting that is absent reads as Nothing.
''' </summary>
Public Class WsSettings
    ''' <summary>
    ''' Each initializer runs once, in declaration order, when a WsSettings is constructed, so an
    ''' instance keeps the values it read then and never reads appSettings again.
    ''' </summary>
    Public ReadOnly Property ConnectionStringEx As String = ConfigurationManager.AppSettings("ConnectionStringEx")
    ''' <summary>
    ''' No setting falls back to another: if ConnectionStringExAlt is absent it stays Nothing and
    ''' ConnectionStringEx is not put in its place, and the same holds for every other pair here.
    ''' </summary>
    Public ReadOnly Property ConnectionStringExAlt As String = ConfigurationManager.AppSettings("ConnectionStringExAlt")
    ''' <summary>
    ''' The connection parts are read as separate keys, and nothing here builds a connection string
    ''' from them or checks them against ConnectionStringEx.
    ''' </summary>
    Public ReadOnly Property DBServer As String = ConfigurationManager.AppSettings("DBServer")
    Public ReadOnly Property DBBaseDados As String = ConfigurationManager.AppSettings("DBBaseDados")
    Public ReadOnly Property DBUser As String = ConfigurationManager.AppSettings("DBUser")
    Public ReadOnly Property DBPassword As String = ConfigurationManager.AppSettings("DBPassword")
    Public ReadOnly Property DBModo As String = ConfigurationManager.AppSettings("DBModo")
    ''' <summary>
    ''' The DBAlt keys mirror DBServer through DBPassword one for one, but there is no alternate
    ''' counterpart of DBModo.
    ''' </summary>
    Public ReadOnly Property DBAltServer As String = ConfigurationManager.AppSettings("DBAltServer")
    Public ReadOnly Property DBAltBaseDados As String = ConfigurationManager.AppSettings("DBAltBaseDados")
    Public ReadOnly Property DBAltUser As String = ConfigurationManager.AppSettings("DBAltUser")
    Public ReadOnly Property DBAltPassword As String = ConfigurationManager.AppSettings("DBAltPassword")
    Public ReadOnly Property DefaultCliente As String = ConfigurationManager.AppSettings("DefaultCliente")
    ''' <summary>
    ''' Default codes are kept as raw text with no parsing, so a numeric code stays a string.
    ''' </summary>
    Public ReadOnly Property DefaultDocVndTipoDoc As String = ConfigurationManager.AppSettings("DefaultDocVndTipoDoc")
    Public ReadOnly Property DefaultDocVndSector As String = ConfigurationManager.AppSettings("DefaultDocVndSector")
    Public ReadOnly Property DefaultDocVndArmazem As String = ConfigurationManager.AppSettings("DefaultDocVndArmazem")
    Public ReadOnly Property DefaultDocVndArmazemOutlet As String = ConfigurationManager.AppSettings("DefaultDocVndArmazemOutlet")
    Public ReadOnly Property DefaultDocIxvolorTipoDoc As String = ConfigurationManager.AppSettings("DefaultDocIxvolorTipoDoc")
    Public ReadOnly Property DefaultDocIxvolorSector As String = ConfigurationManager.AppSettings("DefaultDocIxvolorSector")
    ''' <summary>
    ''' The path is returned as written, with no normalisation or existence check.
    ''' </summary>
    Public ReadOnly Property PercursoPDF As String = ConfigurationManager.AppSettings("PercursoPDF")
    Public ReadOnly Property ServiceController As String = ConfigurationManager.AppSettings("ServiceController")
    Public ReadOnly Property ServiceControllerAlt As String = ConfigurationManager.AppSettings("ServiceControllerAlt")
    Public ReadOnly Property ServiceControllerAltServer As String = ConfigurationManager.AppSettings("ServiceControllerAltServer")
End Class
