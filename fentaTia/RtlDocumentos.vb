Imports System.Configuration
Imports dorroTec

Public Class RtlDocumentos : Implements IDisposable


    ''' <summary>
    ''' Compared exactly with the versao passed to the constructor. Only a match turns on the
    ''' alternate database values and the IvaIncluido and Processo header settings in
    ''' DocumentoInserirEx and DocumentoInserirExIxvolor.
    ''' </summary>
    Const cVersaoOrgani As String = "{B43E2B7C-E4F9-478B-8DCB-AC9A19C3AEDE}"

    Private disposed As Boolean = False
    ''' <summary>
    ''' Created in every constructor and read by almost every method for default document types,
    ''' sectors, warehouses, connection strings and the PDF folder.
    ''' </summary>
    Private gl_Settings As WsSettings = Nothing
    ''' <summary>
    ''' Stays empty with the parameterless constructor, so the cVersaoOrgani checks are then always
    ''' false.
    ''' </summary>
    Private gl_Versao As String = ""
    ''' <summary>
    ''' Used to trace the start and end of the insert and PDF methods and to record stock-check
    ''' failures.
    ''' </summary>
    Private gl_Log As garvaRen2020.SbsLogger = Nothing

    ''' <summary>
    ''' Fills the main RtlHlpDb connection values from WsSettings and leaves gl_Versao empty, so the
    ''' alternate database values are not set here.
    ''' </summary>
    Public Sub New()
        gl_Settings = New WsSettings()
        RtlHlpDb.mDbVersao = gl_Settings.DBModo
        RtlHlpDb.mDbDataBase = gl_Settings.DBBaseDados
        RtlHlpDb.mDbPassword = gl_Settings.DBPassword
        RtlHlpDb.mDbServer = gl_Settings.DBServer
        RtlHlpDb.mDbUserId = gl_Settings.DBUser
        ' Created after the RtlHlpDb values above are assigned, so the connection string it is
        ' given is built once those values are in place.
        gl_Log = New garvaRen2020.SbsLogger(RtlHlpDb.DbSysBuildConnectionString(), "", "System")
    End Sub

    ''' <summary>
    ''' Same setup as the parameterless constructor, but it also keeps versao, which later selects
    ''' the version-specific header values.
    ''' </summary>
    Public Sub New(ByVal versao As String)
        gl_Settings = New WsSettings()
        RtlHlpDb.mDbVersao = gl_Settings.DBModo
        RtlHlpDb.mDbDataBase = gl_Settings.DBBaseDados
        RtlHlpDb.mDbPassword = gl_Settings.DBPassword
        RtlHlpDb.mDbServer = gl_Settings.DBServer
        RtlHlpDb.mDbUserId = gl_Settings.DBUser
        gl_Versao = versao
        ' The four alternate values are copied only for this one version string, and any other
        ' string leaves them as they were.
        If (gl_Versao = cVersaoOrgani) Then
            RtlHlpDb.mAltDbDataBase = gl_Settings.DBAltBaseDados
            RtlHlpDb.mAltDbPassword = gl_Settings.DBAltPassword
            RtlHlpDb.mAltDbServer = gl_Settings.DBAltServer
            RtlHlpDb.mAltDbUserId = gl_Settings.DBAltUser
        End If
        gl_Log = New garvaRen2020.SbsLogger(RtlHlpDb.DbSysBuildConnectionString(), "", "System")
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Nothing is released in either branch, so disposing only sets the flag. Calling it again
        ' changes nothing.
        If Not Me.disposed Then
            If disposing Then
            End If
        End If
        disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Stops the finalizer from running after an explicit Dispose.
        GC.SuppressFinalize(Me)
    End Sub

#Region "Funções de Suporte ao translate"

    ''' <summary>
    ''' Returns the configured outlet warehouse code. DocumentoInserirEx lets a line keep this code.
    ''' </summary>
    Public Function DocumentoArmazemOutlet() As String
        Return gl_Settings.DefaultDocVndArmazemOutlet
    End Function

    ''' <summary>
    ''' Returns the configured default warehouse code that lines are moved to when they name any
    ''' other warehouse.
    ''' </summary>
    Public Function DocumentoArmazemDefault() As String
        Return gl_Settings.DefaultDocVndArmazem
    End Function
#End Region

#Region "Incorporação"

#Region "Documento"

    ''' <summary>
    ''' Reads one document through RtlRetailApi after filling in defaults for an empty type or
    ''' series. For example, ("", "A20", 5) asks for DefaultDocVndTipoDoc, DefaultDocVndSector and
    ''' number 5. On failure it returns a new document with ResultError and the exception text, plus
    ''' the inner exception text when there is one.
    ''' </summary>
    Public Function DocumentoGet(ByVal tpdoc As String, ByVal serie As String, ByVal numero As Double) As dorroTec.RtlDocumentoComercial

        Dim Tipodoc = String.Empty
        Dim TipoSerie = String.Empty
        Dim Res As RtlDocumentoComercial = Nothing
        Try

            Tipodoc = IIf(tpdoc = "", gl_Settings.DefaultDocVndTipoDoc, tpdoc)
            ' A series of "A20" is treated the same as an empty series and replaced by the default
            ' sector.
            TipoSerie = IIf(serie = "" Or serie = "A20", gl_Settings.DefaultDocVndSector, serie)
            Dim iRtlApi As New RtlRetailApi()
            iRtlApi.mConnectionString = gl_Settings.ConnectionStringEx
            iRtlApi.ServiceControler = gl_Settings.ServiceController
            Res = iRtlApi.DocumentoGet(Tipodoc, TipoSerie, numero)
        Catch ex As Exception
            ' The API result is discarded here, and the caller gets a fresh document that only
            ' carries the error.
            Res = New dorroTec.RtlDocumentoComercial()
            Res.Type = EnumResultType.ResultError
            Res.Message = ex.Message
            If (Not IsNothing(ex.InnerException)) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If
        Finally
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Fills header defaults, forces every line into the default warehouse and inserts the document
    ''' through RtlRetailApi. On success it returns the object the API gives back. On failure both
    ''' the input document and a new result document carry ResultError and the same message.
    ''' </summary>
    Public Function DocumentoInserir(ByVal doc As dorroTec.RtlDocumentoComercial) As dorroTec.RtlDocumentoComercial
        Dim Doc_db As dorroTec.RtlDocumentoComercial = Nothing
        Try
            Dim iRtlApi As RtlRetailApi = Nothing
            ' Set before the defaults so that the check before DocumentInsert passes. Nothing
            ' between here and that check changes Type, so only an exception stops the insert.
            doc.Type = EnumResultType.ResultOK

            ' DEFAULTS : Valores por defeito se não vierem definidos no Documento
            ' 1-Tipo de Documento
            doc.DocHeader.TipoDocumento = IIf(doc.DocHeader.TipoDocumento = "", gl_Settings.DefaultDocVndTipoDoc, doc.DocHeader.TipoDocumento)
            ' The Sector is taken from the header's Serie, not from its existing Sector. For
            ' example, Serie "B" gives Sector "B", and an empty Serie gives DefaultDocVndSector,
            ' while Serie itself is left unchanged.
            doc.DocHeader.Sector = IIf(doc.DocHeader.Serie = "", gl_Settings.DefaultDocVndSector, doc.DocHeader.Serie)
            ' 2-Vendedor
            doc.DocHeader.Vendedor = ConfigurationManager.AppSettings("DocEncVendedor") ' OK

            ' 3 Armazem - linhas do documento
            iRtlApi = New RtlRetailApi()
            ' The extended connection string and service controller are used by every public
            ' RtlRetailApi call in this class.
            iRtlApi.mConnectionString = gl_Settings.ConnectionStringEx ' OK
            iRtlApi.ServiceControler = gl_Settings.ServiceController ' OK

            ' ---------------------------------------------------------------------------
            For Each line As dorroTec.RtlDocumentoComercialLin In doc.DocLines
                '' ----------------------------------------------------------------
                '' Regra: qualquer que seja o armazem enviado,
                '' as linhas ficam no armazem por defeito
                '' ----------------------------------------------------------------
                line.Armazem = gl_Settings.DefaultDocVndArmazem
            Next
            ' ---------------------------------------------------------------------------

            If doc.Type = EnumResultType.ResultOK Then
                ' The document returned by the API becomes the result, and the input doc is not
                ' updated with it.
                Doc_db = iRtlApi.DocumentoInsert(doc)
            End If
        Catch ex As Exception
            ' The input document is marked as well, so a caller that keeps its own reference also
            ' sees the failure.
            doc.Type = EnumResultType.ResultError
            doc.Message = ex.Message

            If (Not IsNothing(ex.InnerException)) Then
                doc.Message = doc.Message & vbCrLf & ex.InnerException.Message
            End If

            Doc_db = New dorroTec.RtlDocumentoComercial()
            Doc_db.Type = EnumResultType.ResultError
            Doc_db.Message = doc.Message

        Finally
        End Try
        Return Doc_db
    End Function

    ''' <summary>
    ''' Builds a document from a client code, a date string and a packed line string, then inserts
    ''' it. Lines are separated by Chr(255) and fields by Chr(254) in the order article, warehouse,
    ''' quantity, unit price. For example, "A1&lt;254&gt;01&lt;254&gt;2.5&lt;254&gt;10" gives
    ''' ArtigoId A1, Armazem 01, Quantidade 2.5 and PrecoUnitario 10. Fields after the fourth are
    ''' ignored. It returns the API result, or the built document marked with the error.
    ''' </summary>
    Public Function DocumentoInserirEx(ByVal Cliente As String, ByVal Data As String, ByVal Linhas As String) As dorroTec.RtlDocumentoComercial

        Dim doc As New dorroTec.RtlDocumentoComercial()

        Dim line As dorroTec.RtlDocumentoComercialLin
        Dim strCriterio As String = ""

        ' Logs the raw arguments so that a rejected request can be traced from its input.
        gl_Log.WriteEntry("DocumentoInserirEx Ini : Cliente " & Cliente & " Data  " & Data & " Linhas " & Linhas, True)

        Try

            doc.DocHeader.TipoDocumento = gl_Settings.DefaultDocVndTipoDoc ' OK
            doc.DocHeader.Sector = gl_Settings.DefaultDocVndSector ' OK
            doc.DocHeader.Serie = gl_Settings.DefaultDocVndSector ' OK
            ' CDate parses with the current culture. A date that does not parse throws, and the
            ' outer catch turns that into an error result.
            doc.DocHeader.Data = CDate(Data) ' OK
            doc.DocHeader.Terceiro = Cliente ' OK
            doc.DocHeader.Vendedor = ConfigurationManager.AppSettings("DocEncVendedor") ' OK
            strCriterio = ConfigurationManager.AppSettings("DocEncIVAInc")

            ' The tax-included flag and Processo are set only for the cVersaoOrgani version; otherwise
            ' they keep the entity defaults.
            If (gl_Versao = cVersaoOrgani) Then

                doc.DocHeader.IvaIncluido = True
                ' This assignment decides the flag, overriding the True set just before. Any case
                ' and surrounding spaces are accepted, so " s " gives True and any other value
                ' gives False.
                doc.DocHeader.IvaIncluido = strCriterio.ToUpper().Trim() = "S"

                doc.DocHeader.Processo = "ENC-WEB"

            End If

            ' Processa Linhas
            Try

                ' An empty segment, such as one left by a trailing separator, is skipped by the
                ' length check below.
                Dim strLines As String() = (Linhas.Split(Chr(255)))
                For i As Integer = 0 To strLines.Length - 1
                    If (strLines(i).Length > 0) Then

                        Dim strLine As String() = (strLines(i).Split(Chr(254)))
                        ' A segment with fewer than four fields marks the document as an error but
                        ' the loop goes on, so later good lines are still added. The error status
                        ' then stops the insert.
                        If Not (strLine.Length < 4) Then


                            line = New dorroTec.RtlDocumentoComercialLin()

                            line.Armazem = strLine(1)
                            line.ArtigoId = strLine(0)

                            line.Quantidade = ToDouble(strLine(2))
                            line.PrecoUnitario = ToDouble(strLine(3))
                            doc.DocLines.Add(line)


                        Else

                            doc.Type = EnumResultType.ResultError
                            doc.Message = "Erro ao processar Linhas : Numero de parametros inválido"

                        End If
                    End If
                Next

            Catch ex As Exception

                ' This inner catch records the parse failure on the document and keeps the header,
                ' so the status check that follows skips the insert.
                doc.Type = EnumResultType.ResultError
                doc.Message = ex.Message

                ' Recurso para saber mais informação sobre o  erro
                If (Not IsNothing(ex.InnerException)) Then
                    doc.Message = doc.Message & vbCrLf & ex.InnerException.Message
                End If

            End Try

            ' The insert only runs if no line or parse error has changed Type.
            If (doc.Type = EnumResultType.ResultOK) Then

                Dim iRtlApi As New RtlRetailApi()
                iRtlApi.mConnectionString = gl_Settings.ConnectionStringEx ' OK
                iRtlApi.ServiceControler = gl_Settings.ServiceController ' OK

                For Each line In doc.DocLines

                    ' A line keeps its warehouse only if it is the default or the outlet
                    ' warehouse. For example, with default "A1" and outlet "OUT", a line sent with
                    ' "X9" becomes "A1" and a line sent with "OUT" stays "OUT".
                    If (line.Armazem = gl_Settings.DefaultDocVndArmazem Or line.Armazem = gl_Settings.DefaultDocVndArmazemOutlet) Then
                        Continue For
                    End If

                    line.Armazem = gl_Settings.DefaultDocVndArmazem ' OK

                Next

                If (doc.Type = EnumResultType.ResultOK) Then
                    ' doc is replaced by the API's returned object, so the caller gets whatever
                    ' the insert reports, including its own Type and Message.
                    doc = iRtlApi.DocumentoInsert(doc)
                End If ' doc.Type = EnumResultType.ResultOK
            End If
        Catch ex As Exception

            ' Reached for header failures such as a bad date, or for an exception during the
            ' insert itself.
            doc.Type = EnumResultType.ResultError
            doc.Message = ex.Message

            ' Recurso para saber mais informação sobre o  erro
            If (Not IsNothing(ex.InnerException)) Then
                doc.Message = doc.Message & vbCrLf & ex.InnerException.Message
            End If

        Finally
        End Try

        ' Logged on both success and failure paths because it comes after the Try block.
        gl_Log.WriteEntry("DocumentoInserirEx Fim : ", True)
        Return doc
    End Function

    ''' <summary>
    ''' Same parsing, warehouse rule and insert as DocumentoInserirEx. The only differences are that
    ''' the type and sector come from the Ixvolor settings and Processo is "ENC-WEB-IXVOLOR".
    ''' </summary>
    Public Function DocumentoInserirExIxvolor(ByVal Cliente As String, ByVal Data As String, ByVal Linhas As String) As dorroTec.RtlDocumentoComercial

        Dim doc As New dorroTec.RtlDocumentoComercial()

        Dim line As dorroTec.RtlDocumentoComercialLin
        Dim strCriterio As String = ""

        ' Logs the raw input so that a failed Ixvolor order can be matched to its request.
        gl_Log.WriteEntry("DocumentoInserirExIxvolor Ini : Cliente " & Cliente & " Data  " & Data & " Linhas " & Linhas, True)

        Try

            doc.DocHeader.TipoDocumento = gl_Settings.DefaultDocIxvolorTipoDoc ' OK
            doc.DocHeader.Sector = gl_Settings.DefaultDocIxvolorSector ' OK
            doc.DocHeader.Serie = gl_Settings.DefaultDocIxvolorSector ' OK
            doc.DocHeader.Data = CDate(Data) ' OK
            doc.DocHeader.Terceiro = Cliente ' OK
            doc.DocHeader.Vendedor = ConfigurationManager.AppSettings("DocEncVendedor") ' OK
            strCriterio = ConfigurationManager.AppSettings("DocEncIVAInc")

            If (gl_Versao = cVersaoOrgani) Then

                doc.DocHeader.IvaIncluido = True
                ' Decides the tax-included flag from DocEncIVAInc, overriding the True set on the
                ' line before.
                doc.DocHeader.IvaIncluido = strCriterio.ToUpper().Trim() = "S"

                doc.DocHeader.Processo = "ENC-WEB-IXVOLOR"

            End If

            ' Processa Linhas
            Try

                Dim strLines As String() = (Linhas.Split(Chr(255)))
                For i As Integer = 0 To strLines.Length - 1
                    If (strLines(i).Length > 0) Then

                        Dim strLine As String() = (strLines(i).Split(Chr(254)))
                        ' A segment with fewer than four fields marks the document as an error,
                        ' and the loop still reads the remaining segments.
                        If Not (strLine.Length < 4) Then


                            line = New dorroTec.RtlDocumentoComercialLin()

                            line.Armazem = strLine(1)
                            line.ArtigoId = strLine(0)

                            line.Quantidade = ToDouble(strLine(2))
                            line.PrecoUnitario = ToDouble(strLine(3))
                            doc.DocLines.Add(line)


                        Else

                            doc.Type = EnumResultType.ResultError
                            doc.Message = "Erro ao processar Linhas : Numero de parametros inválido"

                        End If
                    End If
                Next

            Catch ex As Exception

                doc.Type = EnumResultType.ResultError
                doc.Message = ex.Message

                ' Recurso para saber mais informação sobre o  erro
                If (Not IsNothing(ex.InnerException)) Then
                    doc.Message = doc.Message & vbCrLf & ex.InnerException.Message
                End If

            End Try

            ' Skips the insert when any line failed to parse or had too few fields.
            If (doc.Type = EnumResultType.ResultOK) Then

                Dim iRtlApi As New RtlRetailApi()
                iRtlApi.mConnectionString = gl_Settings.ConnectionStringEx ' OK
                iRtlApi.ServiceControler = gl_Settings.ServiceController ' OK

                ' This version also uses the default and outlet warehouses of the normal sales
                ' channel, not Ixvolor settings.
                For Each line In doc.DocLines

                    If (line.Armazem = gl_Settings.DefaultDocVndArmazem Or line.Armazem = gl_Settings.DefaultDocVndArmazemOutlet) Then
                        Continue For
                    End If

                    line.Armazem = gl_Settings.DefaultDocVndArmazem ' OK

                Next

                If (doc.Type = EnumResultType.ResultOK) Then
                    ' The API's returned document replaces doc and becomes the result.
                    doc = iRtlApi.DocumentoInsert(doc)
                End If ' doc.Type = EnumResultType.ResultOK
            End If
        Catch ex As Exception

            doc.Type = EnumResultType.ResultError
            doc.Message = ex.Message

            ' Recurso para saber mais informação sobre o  erro
            If (Not IsNothing(ex.InnerException)) Then
                doc.Message = doc.Message & vbCrLf & ex.InnerException.Message
            End If

        Finally
        End Try

        gl_Log.WriteEntry("DocumentoInserirExIxvolor Fim : ", True)
        Return doc
    End Function

    ''' <summary>
    ''' Asks RtlRetailApi to print the document to PDF and expects the printed file name back in the
    ''' result Message. It then reads that file from PercursoPDF and returns it Base64-encoded in
    ''' Imagem. When the print fails, only Type and Message are copied from the API result and
    ''' Imagem is not filled.
    ''' </summary>
    Public Function DocumentoPdfGet(ByVal Tipo As String, ByVal Serie As String, ByVal numero As Int64) As dorroTec.RtlDocumentoComercialPdf
        Dim DocPdf As New dorroTec.RtlDocumentoComercialPdf

        gl_Log.WriteEntry("DocumentoPdfGet Inicio Tipo " & Tipo & " Numero " & numero.ToString() & " Serie " & Serie.ToString(), garvaRen2020.SbsLogger.LogEntryType.EntryInformation, True)

        ' Starts as OK, and both fields are overwritten later from the print result or from the
        ' catch.
        DocPdf.Type = EnumResultType.ResultOK
        DocPdf.Message = ""
        Try
            Dim iRtlApi As New RtlRetailApi()
            iRtlApi.mConnectionString = gl_Settings.ConnectionStringEx
            iRtlApi.ServiceControler = gl_Settings.ServiceController

            ' The numero here is an Int64, while DocumentoGet takes a Double.
            Dim RtlResul As dorroTec.RtlResult = iRtlApi.DocumentoPrintPdf(Tipo, Serie, numero)
            If (RtlResul.Type = EnumResultType.ResultOK) Then

                Dim PathPDF As String = gl_Settings.PercursoPDF
                Dim strfile As String = RtlResul.Message
                ' The printed file name is cut at its last underscore. For example, "FT_A_123_1"
                ' becomes "FT_A_123" and the file read is FT_A_123.pdf in PercursoPDF. A name with no
                ' underscore makes Substring throw, which ends in the catch below.
                strfile = strfile.Substring(0, strfile.LastIndexOf("_"))

                ' Name holds the cut file name without the .pdf extension.
                DocPdf.Name = strfile
                ' EncodeFile throws when the file cannot be read, and the catch below answers an
                ' error.
                DocPdf.Imagem = EncodeFile(System.IO.Path.Combine(PathPDF, strfile & ".pdf"))
                gl_Log.WriteEntry("DocumentoPdfGet Codificando : " & PathPDF & "\" & strfile, garvaRen2020.SbsLogger.LogEntryType.EntryError, 22100, True)

            Else

                gl_Log.WriteEntry("DocumentoPdfGet Erro : " & RtlResul.Message, garvaRen2020.SbsLogger.LogEntryType.EntryError, 22100, True)

            End If

            ' On success Message is the raw printed name as returned by the API, before the
            ' underscore cut.
            DocPdf.Type = RtlResul.Type
            DocPdf.Message = RtlResul.Message

        Catch ex As Exception

            ' The message gets a method prefix and an "Inner :" part so that it can be told apart
            ' in the log written just below.
            DocPdf.Type = EnumResultType.ResultError
            DocPdf.Message = "DocumentoPdfGet Erro : " & ex.Message
            If (Not IsNothing(ex.InnerException)) Then
                DocPdf.Message = DocPdf.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(DocPdf.Message, garvaRen2020.SbsLogger.LogEntryType.EntryError, 22200, True)

        Finally
        End Try

        gl_Log.WriteEntry("DocumentoPdfGet Fim ", garvaRen2020.SbsLogger.LogEntryType.EntryInformation, True)

        Return DocPdf
    End Function
#End Region

#Region "Exclusivos Telvinor"

    ''' <summary>
    ''' Checks whether an article has enough available stock in the alternate warehouse, using the
    ''' first row returned and its STOCKDISPONIVELARM1 column. Equal amounts pass. For example,
    ''' stock 5 with 5 requested returns True, and 6 requested returns False with a message. An
    ''' article with no rows also returns False. Every False result is logged, and errormsg carries
    ''' the reason.
    ''' </summary>
    Private Function TelvinorTemStockDisponivel(ByVal artigo As String,
                                              ByVal qntnec As Double,
                                              ByRef errormsg As String) As Boolean
        Dim Res As Boolean = True
        Try
            ' Cleared first so that a True result always comes back with an empty message.
            errormsg = String.Empty

            Dim dtArtigo As DataTable = RtlHlpDb.ArtigoExistenciaAlternativaGet(artigo)

            If (dtArtigo.Rows.Count > 0) Then

                ' Definir linha do determinado artigo
                Dim artigoRow As DataRow = dtArtigo.Rows(0)

                ' Obter propriedades
                Dim StockDisponivelArm1 As Double = RtlHlpDb.NotNull(Of Object)(artigoRow("STOCKDISPONIVELARM1"), 0)

                ' Only a request larger than the stock fails, so a zero request always passes when
                ' the article exists.
                If (qntnec > StockDisponivelArm1) Then
                    Res = False
                    errormsg = "Erro:: Artigo <" & artigo & "> não tem stock disponivel. Existem: " & StockDisponivelArm1.ToString() & " . Pedidos: " & qntnec.ToString()
                Else
                    ' Tem stock, pode passar o documento
                End If

            Else
                Res = False
                errormsg = "Erro:: Artigo <" & artigo & "> não existe no Armazém Alternativo"
            End If

        Catch ex As Exception
            Res = False
            errormsg = ex.Message
            If (Not IsNothing(ex.InnerException)) Then
                errormsg = errormsg & vbCrLf & ex.InnerException.Message
            End If
        End Try

        ' Logged once at the end, which covers the shortage, missing article and exception paths.
        If (Not Res) Then
            gl_Log.WriteEntry(errormsg, garvaRen2020.SbsLogger.LogEntryType.EntryError, True)
        End If

        Return Res
    End Function

    ''' <summary>
    ''' Creates a second document on the alternate connection and service controller from a document
    ''' already processed. The header comes from docresult with the Telvinor type, sector, seller
    ''' and third party, no included tax and a Processo that points back to the source. Each line
    ''' goes to the Telvinor warehouse with its price re-read from the alternate price list. A
    ''' failed insert marks docresult as ResultWarning with the error appended, and the alternate
    ''' result is returned.
    ''' </summary>
    Private Function TelvinorDocumentInsert(ByVal docresult As dorroTec.RtlDocumentoComercial) As dorroTec.RtlDocumentoComercial
        Dim Doc_db As New dorroTec.RtlDocumentoComercial
        Dim iRtlApi As New RtlRetailApi()
        Try

            iRtlApi.mConnectionString = gl_Settings.ConnectionStringExAlt ' OK
            iRtlApi.ServiceControler = gl_Settings.ServiceControllerAlt ' OK
            iRtlApi.ServiceControlerServer = gl_Settings.ServiceControllerAltServer ' OK

            Doc_db.DocHeader = RtlHlpDb.GetCopy(Of dorroTec.RtlDocumentoComercialCab)(docresult.DocHeader)

            ' These header values come straight from the application settings and replace the ones
            ' taken from docresult.
            Doc_db.DocHeader.TipoDocumento = ConfigurationManager.AppSettings("TelvinorTipoDoc") ' OK
            Doc_db.DocHeader.Sector = ConfigurationManager.AppSettings("TelvinorSector") ' OK
            Doc_db.DocHeader.Vendedor = ConfigurationManager.AppSettings("TelvinorVendedor") ' OK
            Doc_db.DocHeader.IvaIncluido = False
            ' The source type, sector and number go into Processo before Numero is cleared on the
            ' next line, so this order must stay. For example, type ECL, sector A and number 12
            ' give "Zennoro ECL-A-12".
            Doc_db.DocHeader.Processo = "Zennoro " & docresult.DocHeader.TipoDocumento & "-" & docresult.DocHeader.Sector & "-" & docresult.DocHeader.Numero.ToString()
            Doc_db.DocHeader.Numero = 0
            Doc_db.DocHeader.IvaIncluido = False
            Doc_db.DocHeader.Terceiro = ConfigurationManager.AppSettings("TelvinorTerceiro") ' OK
            Dim Armazem As String = ConfigurationManager.AppSettings("TelvinorArmazem")
            Dim PVP As String = ConfigurationManager.AppSettings("TelvinorPVP")
            Dim PVPnum As Integer = 0
            ' A missing or non-numeric TelvinorPVP leaves the price list at 0.
            Integer.TryParse(PVP, PVPnum)

            For Each line In docresult.DocLines


                ' Each line is taken through GetCopy, and only the returned line is edited and
                ' added.
                Dim NovaLin As dorroTec.RtlDocumentoComercialLin = RtlHlpDb.GetCopy(Of dorroTec.RtlDocumentoComercialLin)(line)
                NovaLin.Armazem = Armazem

                ' Obter Preco de venda
                Dim dtArtigoPreco As DataTable = RtlHlpDb.ArtigosPrecoVendaAlternativaGet(NovaLin.ArtigoId, 0, PVPnum)

                ' Uses UnitPrice from the first returned row. An article with no price row is
                ' added at price 0 instead of being dropped.
                If (dtArtigoPreco.Rows.Count > 0) Then
                    Dim artigoRow As DataRow = dtArtigoPreco.Rows(0)
                    NovaLin.PrecoUnitario = RtlHlpDb.NotNull(Of Object)(artigoRow("UnitPrice"), 0)
                Else
                    NovaLin.PrecoUnitario = 0
                End If

                Doc_db.DocLines.Add(NovaLin)

            Next

            ' Doc_db is replaced by the API's returned document, whose Type decides whether
            ' docresult gets a warning.
            Doc_db = iRtlApi.DocumentoInsert(Doc_db)
            If (Doc_db.Type = EnumResultType.ResultOK) Then
                ' OK
            Else
                ' A warning rather than an error, so the source document's own outcome is kept and
                ' the alternate failure is only reported.
                docresult.Type = EnumResultType.ResultWarning
                docresult.Message = docresult.Message & vbCrLf & Doc_db.Message
            End If

        Catch ex As Exception
            Doc_db.Type = EnumResultType.ResultError
            Doc_db.Message = ex.Message
            If (Not IsNothing(ex.InnerException)) Then
                Doc_db.Message = Doc_db.Message & vbCrLf & ex.InnerException.Message
            End If
            ' An exception here also only downgrades docresult to a warning, with the alternate
            ' error text appended.
            docresult.Type = EnumResultType.ResultWarning
            docresult.Message = docresult.Message & vbCrLf & Doc_db.Message
        End Try
        Return Doc_db
    End Function

#End Region

#End Region


#Region "Documento"


    Public Function DocumentoCreate() As dorroTec.RtlDocumentoComercial

        Return New dorroTec.RtlDocumentoComercial()
    End Function

    ''' <summary>
    ''' A new line starts with Insert status, so a line built here is ready for DocumentoInsertLine.
    ''' </summary>
    Public Function DocumentoCreateLine() As dorroTec.RtlDocumentoComercialLin

        Dim result As New dorroTec.RtlDocumentoComercialLin()

        result.Status = RtlDocumentoComercialLin.enumLineStatus.Insert
        Return result
    End Function

    Public Function DocumentoInsertLine(ByVal doc As dorroTec.RtlDocumentoComercial, ByVal lin As dorroTec.RtlDocumentoComercialLin) As dorroTec.RtlDocumentoComercial

        Dim iLinha As Integer = 0

        Try

            For Each linha As dorroTec.RtlDocumentoComercialLin In doc.DocLines
                iLinha = IIf(linha.Linha > iLinha, linha.Linha, iLinha)
            Next

            iLinha = iLinha + 1
            lin.Linha = iLinha
            lin.Status = RtlDocumentoComercialLin.enumLineStatus.Insert

            doc.DocLines.Add(lin)

            ' A successful add resets Type and Message, clearing any earlier error left on the
            ' document.
            doc.Type = EnumResultType.ResultOK
            doc.Message = ""

        Catch ex As Exception
            doc.Type = EnumResultType.ResultError
            doc.Message = "Erro ao inserir Linha. " & ex.Message
        End Try


        Return doc
    End Function

    ''' <summary>
    ''' Returns the first line whose Linha matches, whatever its status. It returns Nothing when no
    ''' line matches, and a line with ResultError when the document is Nothing or the search throws.
    ''' </summary>
    Public Function DocumentoFindLine(ByVal doc As dorroTec.RtlDocumentoComercial, ByVal iNumLinha As Integer) As dorroTec.RtlDocumentoComercialLin
        Dim linha As RtlDocumentoComercialLin = Nothing

        If IsNothing(doc) Then
            linha = New RtlDocumentoComercialLin()
            linha.Type = EnumResultType.ResultError
            linha.Message = "Documento não está alocado"
            Return linha
        End If

        Try
            For Each l As RtlDocumentoComercialLin In doc.DocLines
                If (l.Linha = iNumLinha) Then
                    linha = l
                    Exit For
                End If
            Next

        Catch ex As Exception
            linha = New RtlDocumentoComercialLin()
            linha.Type = EnumResultType.ResultError
            linha.Message = ex.Message
        End Try

        Return linha
    End Function

    ''' <summary>
    ''' Marks the first line with the given number as Delete without removing it from DocLines, so
    ''' it can still be found and is still counted when new lines are numbered. A number with no
    ''' match gives ResultError "Linha não existe", and a Nothing document gives a new document with
    ''' an error.
    ''' </summary>
    Public Function DocumentoDeleteLine(ByVal doc As dorroTec.RtlDocumentoComercial, ByVal iNumLinha As Integer) As dorroTec.RtlDocumentoComercial
        Dim bFindLine As Boolean = False

        Try
            If IsNothing(doc) Then
                doc = New dorroTec.RtlDocumentoComercial()
                doc.Type = EnumResultType.ResultError
                doc.Message = "Documento não está alocado "
            Else
                For Each linha As RtlDocumentoComercialLin In doc.DocLines
                    If (linha.Linha = iNumLinha) Then

                        linha.Status = RtlDocumentoComercialLin.enumLineStatus.Delete
                        bFindLine = True
                        Exit For
                    End If
                Next

                ' Type and Message are reset on success, clearing any earlier status on the
                ' document.
                If bFindLine Then

                    doc.Type = EnumResultType.ResultOK
                    doc.Message = ""


                Else
                    doc.Type = EnumResultType.ResultError
                    doc.Message = "Linha não existe"
                End If
            End If

        Catch ex As Exception
            doc.Type = EnumResultType.ResultError
            doc.Message = "Erro " & ex.Message

        End Try


        Return doc
    End Function

#End Region

    ''' <summary>
    ''' Converts the quantity and price fields of the packed line strings.
    ''' </summary>
    Private Function ToDouble(ByVal sVal As String) As Double
        Dim fRes As Double = 0.0

        Dim sRes As String = String.Empty

        Try

            If (sVal.Length > 0) Then
                ' A dot is turned into a comma and the value read with the ERP's pt-PT comma decimal,
                ' whatever the current culture, so "2.5" is 2.5. An empty value yields 0; one that
                ' does not parse throws, and the document comes back as an error.
                sRes = sVal.Replace(".", ",")
                fRes = Convert.ToDouble(sRes, Globalization.CultureInfo.GetCultureInfo("pt-PT"))
            End If

        Catch ex As Exception
            Throw
        End Try
        Return fRes
    End Function

    ''' <summary>
    ''' Reads a whole file and returns it as a Base64 string. FileMode.Open needs the file to exist
    ''' already, so a missing PDF throws to the caller.
    ''' </summary>
    Private Function EncodeFile(ByVal srcFile As String) As String
        Dim encodeStr As String = ""
        Dim bytes As Byte()
        Try
            Dim fs = New System.IO.FileStream(srcFile, System.IO.FileMode.Open)
            ' The whole file is read into one array, so its length must fit an Integer. Any
            ' failure is thrown to the caller.
            ReDim bytes(CInt(fs.Length) - 1)
            fs.Read(bytes, 0, CInt(fs.Length))
            fs.Close()
            ' The whole file is encoded in memory, so the string is about four thirds of the file
            ' size.
            encodeStr = Convert.ToBase64String(bytes)

        Catch ex As Exception
            Throw
        End Try
        Return encodeStr
    End Function

    ''' <summary>
    ''' Overwrites destFile if it exists. Any failure, bad Base64 included, is thrown to the
    ''' caller.
    ''' </summary>
    Public Sub DecodeFile(ByVal img As String, ByVal destFile As String)
        Dim bytes As Byte()
        Try

            ' Decoding happens before the existing file is deleted, so bad Base64 throws here and
            ' leaves any file at destFile untouched.
            bytes = Convert.FromBase64String(img)

            If System.IO.File.Exists(destFile) Then
                System.IO.File.Delete(destFile)
            End If

            ' FileMode.Create writes a new file, and the Delete above has already removed any
            ' earlier one.
            Dim fs As New System.IO.FileStream(destFile, System.IO.FileMode.Create)
            fs.Write(bytes, 0, bytes.Length)
            fs.Close()

        Catch ex As Exception
            Throw
        End Try

    End Sub

End Class
