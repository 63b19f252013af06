' Holds one EDI export configuration for an SAP Business One company: connection credentials,
' source document type, output format, and delivery settings for FTP, e-mail and directory copy.
' The settings are stored as SOAP XML through ToXML and FromXML, which run the custom
' ISerializable pair GetObjectData and the serialization constructor. In that constructor, keys
' missing from the stored data fall back to defaults or to other keys. isvalid checks the settings
' before use and reports the first problem in LastErrorDescription. Reactive, in two overloads,
' connects through the DI API and finds the format matching Export_Output_fileType. It then counts
' the documents of one export run, chosen by date or by export number, and unless testing resets
' their export marker fields. UnInstall deletes the configuration row from the parameters table.
Imports IXVINOR_ClassLib.Objets

<Serializable()> _
Partial Public Class ExportDefinition
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Backing fields. Most keys in GetObjectData and the serialization constructor repeat these
    ''' names as string literals, so changing a literal key stops data already stored under it from
    ''' being read. DB_PASS holds the StrCrypt output, not the plain password.
    ''' </summary>
    Dim NAME, DB, DB_LOG, DB_PASS As String
    Dim MARKSRCDOCPRINTED, bParam1 As Boolean
    Dim SRCDOCTYPE, PREFIXZU As String
    Dim EXECPROP As ExecutionProperties
    Dim FILETYPE As String
    Dim FTP_SEND As Boolean
    ''' <summary>
    ''' FTPPASS, like DB_PASS, holds the value returned by StrCrypt; only the Ftp_Server_Pass
    ''' property hands it out decrypted.
    ''' </summary>
    Dim FTPREP, FTPPASS, FTPLOG As String
    Dim EMAILSEND As Boolean
    Dim EMAILADRDST, EMAILADREXP As String
    Dim ACTIF As Boolean
    Dim DIR, FTPNAME As String
    Dim FTPWITHSLL As Boolean
    Dim SQLQuery As String
    Dim COPIEREP As Boolean
    Dim COPIEDIR As String
    Dim ConcatFiles As Boolean
    Dim AbortErrConcat As Boolean
    Dim ExportErrDocs, JoinPDF As Boolean
    Dim CrystalModel, ErrMail, PDFRep, SQLProcName As String

    ''' <summary>
    ''' Set by isvalid (description only) and by both Reactive overloads, which clear all three on
    ''' entry and set the code to -1 on failure.
    ''' </summary>
    Public LastErrorSource As String
    Public LastErrorCode As Integer
    Public LastErrorDescription As String
    Public Exported As Hashtable 'clef=chaine(identifiant du doc source) valeur=identifiant du doc cible
    Public NotExported As Hashtable 'clef=chaine(identifiant du doc source) valeur=identifiant du doc non exporté

    Public Sub New()
    End Sub

    Public Property Export_AllowExportErrDocs() As Boolean
        Get
            Return ExportErrDocs
        End Get
        Set(ByVal Value As Boolean)
            ExportErrDocs = Value
        End Set
    End Property

    Public Property Export_ReqSql_Complement() As String
        Get
            Return SQLQuery
        End Get
        Set(ByVal Value As String)
            SQLQuery = Value
        End Set
    End Property

    Public Property Export_ErrMail() As String
        Get
            Return ErrMail
        End Get
        Set(ByVal Value As String)
            ErrMail = Value
        End Set
    End Property

    Public Property Sap_DB() As String
        Get
            Return DB
        End Get
        Set(ByVal Value As String)
            DB = Value
        End Set
    End Property

    Public Property Sap_Log() As String
        Get
            Return DB_LOG
        End Get
        Set(ByVal Value As String)
            DB_LOG = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter decrypts on every read and the setter encrypts on every write, both with the same
    ''' fixed key. Callers see plain text, while DB_PASS and the serialized DB_PASS entry stay in
    ''' StrCrypt form.
    ''' </summary>
    Public Property Sap_Pass() As String
        Get
            Return StrDecrypt(DB_PASS, "ENCRYPTION_KEY_PLACEHOLDER", False)
        End Get
        Set(ByVal Value As String)
            DB_PASS = StrCrypt(Value, "ENCRYPTION_KEY_PLACEHOLDER")
        End Set
    End Property

    Public Property Export_input_doctype() As String
        Get
            Return SRCDOCTYPE
        End Get
        Set(ByVal Value As String)
            SRCDOCTYPE = Value
        End Set
    End Property

    Public Property Export_MarqueInputDocPrinted() As Boolean
        Get
            Return MARKSRCDOCPRINTED
        End Get
        Set(ByVal Value As Boolean)
            MARKSRCDOCPRINTED = Value
        End Set
    End Property

    Public Property Export_bParam1() As Boolean
        Get
            Return bParam1
        End Get
        Set(ByVal Value As Boolean)
            bParam1 = Value
        End Set
    End Property

    Public Property Export_prefixZU() As String
        Get
            Return PREFIXZU
        End Get
        Set(ByVal Value As String)
            PREFIXZU = Value
        End Set
    End Property

    ''' <summary>
    ''' Created on first read, so callers get an instance even on an object built with the empty
    ''' constructor. There is no setter; only the serialization constructor replaces the instance.
    ''' </summary>
    Public ReadOnly Property Export_ExecProperties() As ExecutionProperties
        Get
            If EXECPROP Is Nothing Then EXECPROP = New ExecutionProperties
            Return EXECPROP
        End Get
    End Property

    Public Property Export_Output_fileType() As String
        Get
            Return FILETYPE
        End Get
        Set(ByVal Value As String)
            FILETYPE = Value
        End Set
    End Property

    Public Property Export_ToFtp() As Boolean
        Get
            Return FTP_SEND
        End Get
        Set(ByVal Value As Boolean)
            FTP_SEND = Value
        End Set
    End Property

    Public Property Ftp_Dir() As String
        Get
            Return FTPREP
        End Get
        Set(ByVal Value As String)
            FTPREP = Value
        End Set
    End Property

    Public Property Ftp_Server_Login() As String
        Get
            Return FTPLOG
        End Get
        Set(ByVal Value As String)
            FTPLOG = Value
        End Set
    End Property

    ''' <summary>
    ''' Same encrypt-on-set, decrypt-on-get scheme as Sap_Pass, applied to FTPPASS.
    ''' </summary>
    Public Property Ftp_Server_Pass() As String
        Get
            Return StrDecrypt(FTPPASS, "ENCRYPTION_KEY_PLACEHOLDER", False)
        End Get
        Set(ByVal Value As String)
            FTPPASS = StrCrypt(Value, "ENCRYPTION_KEY_PLACEHOLDER")
        End Set
    End Property

    Public Property Ftp_Server_SSL() As Boolean
        Get
            Return FTPWITHSLL
        End Get
        Set(ByVal Value As Boolean)
            FTPWITHSLL = Value
        End Set
    End Property

    Public Property Ftp_Server_Name() As String
        Get
            Return FTPNAME
        End Get
        Set(ByVal Value As String)
            FTPNAME = Value
        End Set
    End Property

    Public Property Export_ToMail() As Boolean
        Get
            Return EMAILSEND
        End Get
        Set(ByVal Value As Boolean)
            EMAILSEND = Value
        End Set
    End Property

    Public Property Mail_Destinataire() As String
        Get
            Return EMAILADRDST
        End Get
        Set(ByVal Value As String)
            EMAILADRDST = Value
        End Set
    End Property

    Public Property Mail_Expediteur() As String
        Get
            Return EMAILADREXP
        End Get
        Set(ByVal Value As String)
            EMAILADREXP = Value
        End Set
    End Property

    Public Property ExportConcat() As Boolean
        Get
            Return ConcatFiles
        End Get
        Set(ByVal Value As Boolean)
            ConcatFiles = Value
        End Set
    End Property

    Public Property ExportAbordOnErr() As Boolean
        Get
            Return AbortErrConcat
        End Get
        Set(ByVal Value As Boolean)
            AbortErrConcat = Value
        End Set
    End Property

    Public Property Export_Actif() As Boolean
        Get
            Return ACTIF
        End Get
        Set(ByVal Value As Boolean)
            ACTIF = Value
        End Set
    End Property

    Public Property Export_Name() As String
        Get
            Return NAME
        End Get
        Set(ByVal Value As String)
            NAME = Value
        End Set
    End Property

    Public Property Export_Ouput_SaveFile_Dir() As String
        Get
            Return DIR
        End Get
        Set(ByVal Value As String)
            DIR = Value
        End Set
    End Property

    Public Property Export_ToDirectory() As Boolean
        Get
            Return COPIEREP
        End Get
        Set(ByVal Value As Boolean)
            COPIEREP = Value
        End Set
    End Property

    Public Property Export_CopyDirectory() As String
        Get
            Return COPIEDIR
        End Get
        Set(ByVal Value As String)
            COPIEDIR = Value
        End Set
    End Property

    Public Property Export_Crystal_JoinPDF() As Boolean
        Get
            Return JoinPDF
        End Get
        Set(ByVal Value As Boolean)
            JoinPDF = Value
        End Set
    End Property

    ''' <summary>
    ''' Typed Object but stored as a String through CStr. Setting Nothing or an empty value also
    ''' forces Export_Crystal_JoinPDF to False; setting JoinPDF afterwards can still turn it back
    ''' on.
    ''' </summary>
    Public Property Export_Crystal_Model() As Object
        Get
            Return CrystalModel
        End Get
        Set(ByVal Value As Object)
            CrystalModel = CStr(Value)
            If CrystalModel Is Nothing OrElse CrystalModel = "" Then JoinPDF = False
        End Set
    End Property

    ''' <summary>
    ''' Uses the VB Trim function, which returns an empty string for Nothing, so PDFRep is not
    ''' Nothing after a set.
    ''' </summary>
    Public Property Export_Crystal_PDFRep() As String
        Get
            Return PDFRep
        End Get
        Set(ByVal Value As String)
            PDFRep = Trim(Value)
        End Set
    End Property

    ''' <summary>
    ''' Uses the String.Trim method, so assigning Nothing raises NullReferenceException. The
    ''' serialization constructor catches that case and stores an empty string instead.
    ''' </summary>
    Public Property Export_SQLProcName() As String
        Get
            Return SQLProcName
        End Get
        Set(ByVal Value As String)
            SQLProcName = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Checks run in a fixed order, and the first failure returns False with its message in
    ''' LastErrorDescription. VB string comparison with "" treats Nothing as empty, so a Nothing
    ''' name or save directory fails too.
    ''' </summary>
    Public Function isvalid() As Boolean

        If Export_Name = "" Then
            Me.LastErrorDescription = "Le nom de l'export n'est pas correct"
            Return False
        End If
        ' Cleared only after the name passes, so each later return either sets a new message or
        ' leaves it empty on success.
        Me.LastErrorDescription = ""

        If Export_ToMail Then
            If Mail_Destinataire Is Nothing OrElse Mail_Destinataire = "" OrElse _
            Mail_Expediteur Is Nothing OrElse Mail_Expediteur = "" Then
                Me.LastErrorDescription = "La définition des paramètres d'export par e-mail n'est pas correcte"
                Return False
            End If
        End If

        ' Only Nothing is rejected here, so empty login, password or directory strings pass; the
        ' server name and SSL flag are not checked.
        If Export_ToFtp Then
            If Ftp_Server_Login Is Nothing OrElse _
                Ftp_Server_Pass Is Nothing OrElse _
                    Ftp_Dir Is Nothing Then
                Me.LastErrorDescription = "La définition des paramètres d'export par FTP n'est pas correcte"
                Return False
            End If
        End If

        ' Document type and output format may be empty strings but not Nothing.
        If Export_input_doctype Is Nothing Or Export_Output_fileType Is Nothing Then
            Me.LastErrorDescription = "La définition des paramètres d'export du document (Document source/type de fichier) n'est pas correcte"
            Return False
        End If

        If Sap_DB Is Nothing OrElse Sap_Log Is Nothing OrElse Sap_Pass Is Nothing Then
            Me.LastErrorDescription = "La définition des paramètres de la société SAP n'est pas correcte"
            Return False
        End If

        If Export_Ouput_SaveFile_Dir = "" Then
            Me.LastErrorDescription = "La définition d'un répertoire de sauvegarde des fichers exportés est obligatoire"
            Return False
        End If

        ' The SQL procedure name is required only when the output format ID is exactly ExportSQL.
        If Export_Output_fileType = "ExportSQL" And Export_SQLProcName = "" Then
            Me.LastErrorDescription = "La définition de la procédure SQL est obligatoire"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The SOAP formatter calls GetObjectData to fill the stream, and the stream's internal buffer
    ''' is then decoded as UTF-8 text.
    ''' </summary>
    Public Function ToXML() As String
        Dim Strm As IO.MemoryStream = New IO.MemoryStream
        Dim sp As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        sp.Serialize(Strm, Me)
        Return System.Text.Encoding.UTF8.GetString(Strm.GetBuffer)
    End Function

    ''' <summary>
    ''' Reverses ToXML: the text is encoded to UTF-8 into a byte buffer, wrapped in a stream and
    ''' deserialized, which runs the serialization constructor below.
    ''' </summary>
    Public Shared Function FromXML(ByVal sXML As String) As ExportDefinition
        Dim sp As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        ' The array upper bound is Length*2, giving Length*2+1 bytes, for example 201 bytes for a
        ' 100-character string; bytes after the encoded text stay zero.
        Dim Data() As Byte = New Byte((sXML.Length * 2)) {}
        System.Text.Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, Data, 0)
        Dim Strm As System.IO.MemoryStream = New System.IO.MemoryStream(Data)
        sp.TypeFormat = System.Runtime.Serialization.Formatters.FormatterTypeStyle.XsdString
        Return CType(sp.Deserialize(Strm), ExportDefinition)

    End Function

    ''' <summary>
    ''' Writes each setting under a fixed key. The two passwords are written from their fields, so
    ''' the stored XML carries their StrCrypt form. The nested Try blocks let later keys still be
    ''' written if one group fails, and the outer catch returns silently with whatever was added so
    ''' far.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        Try
            info.AddValue("DB", Sap_DB)
            info.AddValue("NAME", Export_Name)
            info.AddValue("DB_LOG", Sap_Log)
            info.AddValue("DB_PASS", DB_PASS)
            info.AddValue("SRCDOCTYPE", Export_input_doctype)
            Try
                info.AddValue("PREFIXZU", Export_prefixZU)
            Catch EX As Exception
                ' If adding PREFIXZU fails, an empty string is written under the same key instead.
                info.AddValue("PREFIXZU", "")
            End Try
            ' Reading the property creates an ExecutionProperties instance if none existed, so the
            ' EXECPROP key gets an object rather than Nothing.
            info.AddValue("EXECPROP", Export_ExecProperties)
            info.AddValue("FILETYPE", Export_Output_fileType)
            info.AddValue("FTP_SEND", Export_ToFtp)
            info.AddValue("FTPREP", Ftp_Dir)
            info.AddValue("FTPPASS", FTPPASS)
            info.AddValue("FTPLOG", Ftp_Server_Login)
            info.AddValue("EMAILSEND", Export_ToMail)
            info.AddValue("EMAILADRDST", Mail_Destinataire)
            info.AddValue("EMAILADREXP", Mail_Expediteur)
            info.AddValue("ACTIF", Export_Actif)
            info.AddValue("DIR", Export_Ouput_SaveFile_Dir)
            info.AddValue("FTPWITHSLL", Ftp_Server_SSL)
            info.AddValue("FTPNAME", Ftp_Server_Name)
            info.AddValue("SQLQuery", Export_ReqSql_Complement)
            info.AddValue("ConcatFiles", ExportConcat)
            info.AddValue("AbortErrConcat", AbortErrConcat)
            info.AddValue("ExportErrDocs", Export_AllowExportErrDocs)
            Try
                info.AddValue("COPIEDIR", Export_CopyDirectory)
                info.AddValue("COPIEREP", Export_ToDirectory)
                info.AddValue("JoinPDF", Export_Crystal_JoinPDF)
                info.AddValue("CrystalModel", Export_Crystal_Model)
                info.AddValue("PDFRep", Export_Crystal_PDFRep)
                info.AddValue("ErrMail", Export_ErrMail)
            Catch ex As Exception
            End Try
            Try
                info.AddValue("SQLProcName", Export_SQLProcName)
            Catch ex As Exception
            End Try
            info.AddValue("MARKSRCDOCPRINTED", MARKSRCDOCPRINTED)
            info.AddValue("bParam1", bParam1)
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Runs when FromXML deserializes. Core keys are read without their own guards, so a missing
    ''' one ends the whole read in the outer catch, and the settings after it keep their defaults.
    ''' Optional keys each have their own Try, with a default value or another key to read.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            Export_Name = info.GetString("NAME")
            Sap_DB = info.GetString("DB")
            Sap_Log = info.GetString("DB_LOG")
            ' Assigned to the field, not through Sap_Pass, so the stored StrCrypt text is kept as
            ' it is and not encrypted a second time.
            DB_PASS = info.GetString("DB_PASS")
            Export_input_doctype = info.GetString("SRCDOCTYPE")
            Try
                Export_prefixZU = info.GetString("PREFIXZU")
            Catch ex As Exception
                Export_prefixZU = ""
            End Try
            Export_Output_fileType = info.GetString("FILETYPE")
            Export_ToFtp = info.GetBoolean("FTP_SEND")
            Ftp_Dir = info.GetString("FTPREP")
            ' Same direct field assignment as DB_PASS, keeping the FTP password in its stored
            ' form.
            FTPPASS = info.GetString("FTPPASS")
            Ftp_Server_Login = info.GetString("FTPLOG")
            Export_ToMail = info.GetBoolean("EMAILSEND")
            Mail_Destinataire = info.GetString("EMAILADRDST")
            Mail_Expediteur = info.GetString("EMAILADREXP")
            Export_Actif = info.GetBoolean("ACTIF")
            Export_Ouput_SaveFile_Dir = info.GetString("DIR")
            Ftp_Server_Name = info.GetString("FTPNAME")
            Ftp_Server_SSL = info.GetBoolean("FTPWITHSLL")
            Export_ReqSql_Complement = info.GetString("SQLQuery")
            ' The new instance only supplies the type for GetValue and is then replaced by the
            ' deserialized one.
            EXECPROP = New ExecutionProperties
            EXECPROP = CType(info.GetValue("EXECPROP", EXECPROP.GetType), ExecutionProperties)
            Try
                Export_CopyDirectory = info.GetString("COPIEDIR")
                Export_ToDirectory = info.GetBoolean("COPIEREP")
            Catch ex As Exception
                Export_CopyDirectory = ""
                Export_ToDirectory = False
            End Try
            ' If ConcatFiles is absent, the value is read from the key ArchiveZip. If neither
            ' exists, the exception from inside the Catch reaches the outer catch and the settings
            ' after this point are not loaded.
            Try
                ExportConcat = info.GetBoolean("ConcatFiles")
            Catch ex As Exception
                ExportConcat = info.GetBoolean("ArchiveZip")
            End Try
            ' JoinPDF must be read before CrystalModel. The model setter turns JoinPDF off when
            ' the model is empty, and reading JoinPDF afterwards would overwrite that.
            Try
                Export_Crystal_JoinPDF = info.GetBoolean("JoinPDF")
                Export_Crystal_Model = info.GetString("CrystalModel")
                Export_Crystal_PDFRep = info.GetString("PDFRep")
            Catch ex As Exception
                Export_Crystal_JoinPDF = False
                Export_Crystal_Model = ""
                Export_Crystal_PDFRep = ""
            End Try
            ' If either key is missing, the error-document flag comes from UpdateZuOnErr and
            ' AbortErrConcat copies ExportConcat, which is why ConcatFiles is read first. A
            ' missing UpdateZuOnErr then ends the read in the outer catch.
            Try
                Export_AllowExportErrDocs = info.GetBoolean("ExportErrDocs")
                AbortErrConcat = info.GetBoolean("AbortErrConcat")
            Catch
                Export_AllowExportErrDocs = info.GetBoolean("UpdateZuOnErr")
                AbortErrConcat = ExportConcat
            End Try
            Try
                Export_ErrMail = info.GetString("ErrMail")
            Catch ex As Exception
                Export_ErrMail = ""
            End Try
            Try
                Export_SQLProcName = info.GetString("SQLProcName")
            Catch ex As Exception
                Export_SQLProcName = ""
            End Try
            ' Each absent flag defaults to False.
            Try
                MARKSRCDOCPRINTED = info.GetBoolean("MARKSRCDOCPRINTED")
            Catch ex As Exception
                MARKSRCDOCPRINTED = False
            End Try
            Try
                bParam1 = info.GetBoolean("bParam1")
            Catch ex As Exception
                bParam1 = False
            End Try
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Connects with the stored credentials and deletes the parameter row whose U_Name equals the
    ''' export name after StrClean, then returns True. Any failure, including the connection,
    ''' returns False. The recordset is released on both the success path and the error path, and on
    ''' error the exception is rethrown to the outer catch.
    ''' </summary>
    Public Function UnInstall() As Boolean

        Try
            Dim oCmp As SAPbobsCOM.Company = GetConnection(Sap_DB, Sap_Log, Sap_Pass, Nothing, False)
            Dim OR1 As SAPbobsCOM.Recordset = oCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try

                OR1.DoQuery("Delete from ""@IXVINOR_EDI_PARAMS"" where ""U_Name""='" & StrClean(Export_Name, False) & "'")
                modFileFormatTools.ReleaseComObject(OR1)
            Catch ex As Exception
                modFileFormatTools.ReleaseComObject(OR1)
                Throw ex
            End Try

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only acts when ExportConcat is set. The format object first runs ConcatFiles, then ExportDoc
    ''' receives its directory name, file name and execution number, with the same company
    ''' connection.
    ''' </summary>
    Private Sub ExportAllDoc(ByVal filetype As B1_EDI_FileFormat.clsFileFormatType, ByRef oComp As SAPbobsCOM.Company)

        If ExportConcat Then
            filetype.ConcatFiles()
            ExportDoc(filetype.DirectoryName, filetype.FileName, filetype.NumeroExecution, filetype, oComp)
        End If

    End Sub

    ''' <summary>
    ''' Resets the error fields and result tables, loads the document type definitions and connects.
    ''' It then resolves the source table through DocList and the format through FileTypes. Returns
    ''' the number of matching documents, or -1 with LastErrorSource, LastErrorCode and
    ''' LastErrorDescription set if anything fails, including a format not found.
    ''' </summary>
    Public Function Reactive(ByVal ExpDate As Date, Optional ByVal isTest As Boolean = False) As Integer
        Try
            Me.LastErrorSource = ""
            Me.LastErrorCode = 0
            Me.LastErrorDescription = ""
            Me.Exported = New Hashtable
            Me.NotExported = New Hashtable
            B1_EDI_FileFormat.clsDocTypeDefinition.LoadDocDefinition()

            Dim oComp As SAPbobsCOM.Company
            Dim OR1, OR2 As SAPbobsCOM.Recordset
            Dim i As Integer
            Dim FT As B1_EDI_FileFormat.clsFileFormatType = Nothing

            oComp = GetConnection(Sap_DB, Sap_Log, Sap_Pass, Nothing, False)
            Dim UDT As B1_EDI_FileFormat.clsDocTypeDefinition = B1_EDI_FileFormat.clsDocTypeDefinition.DocList(Export_input_doctype)

            OR1 = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            OR2 = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                ' There is no Exit For, so if several formats share the ID, the last one in
                ' FileTypes wins.
                For Each fmt As B1_EDI_FileFormat.clsFileFormatType In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                    If fmt.FormatID = Export_Output_fileType Then FT = fmt
                Next
                If FT Is Nothing Then Throw New Exception("L'interpréteur de format n'a pas été trouvé !")

                ' The optional SQL complement is appended in parentheses as an extra AND
                ' condition, so it must be a valid WHERE fragment on the document table. The two
                ' branches differ only in this clause.
                If Export_ReqSql_Complement <> "" Then
                    ' The table is "O" followed by UDT.TableName. Rows must have the
                    ' LA_ZU_DATEEXPORT field set, later than 19500101, and equal to ExpDate in
                    ' year, month and day, with the LA_ZU_AEXPORTER field equal to 'Y'. When
                    ' FT.DocServiceExportable is False, only rows with DocType 'I' count.
                    ' DAYOFMONTH replaces DAY when IsB1HVersion is set.
                    OR1.DoQuery("Select count(*) from ""O" & _
                                               UDT.TableName & """ where ""U_" & _
                                               FT.LA_ZU_DATEEXPORT & """ is not null and ""U_" & _
                                               FT.LA_ZU_DATEEXPORT & """>'19500101' and YEAR(""U_" & FT.LA_ZU_DATEEXPORT & """)=" & _
                                               ExpDate.Year.ToString & " and MONTH(""U_" & FT.LA_ZU_DATEEXPORT & """)=" & ExpDate.Month.ToString & " and DAY" & _
                                               IIf(IsB1HVersion, "OFMONTH", "") & "(""U_" & FT.LA_ZU_DATEEXPORT & """)=" & ExpDate.Day.ToString & _
                                               " and ""U_" & FT.LA_ZU_AEXPORTER & """='Y' " & _
                                               IIf(FT.DocServiceExportable, "", "and ""DocType""='I'") & _
                                               " and (" & Export_ReqSql_Complement & ")")
                Else
                    OR1.DoQuery("Select count(*) from ""O" & _
                                               UDT.TableName & """ where ""U_" & _
                                               FT.LA_ZU_DATEEXPORT & """ is not null and ""U_" & _
                                               FT.LA_ZU_DATEEXPORT & """>'19500101' and YEAR(""U_" & FT.LA_ZU_DATEEXPORT & """)=" & _
                                               ExpDate.Year.ToString & " and MONTH(""U_" & FT.LA_ZU_DATEEXPORT & """)=" & ExpDate.Month.ToString & " and DAY" & _
                                               IIf(IsB1HVersion, "OFMONTH", "") & "(""U_" & FT.LA_ZU_DATEEXPORT & """)=" & ExpDate.Day.ToString & _
                                               " and ""U_" & FT.LA_ZU_AEXPORTER & """='Y' " & _
                                              IIf(FT.DocServiceExportable, "", "and ""DocType""='I'") & " ")
                End If

                ' The update repeats the count's WHERE clause and runs after it, so the returned
                ' count equals the rows the update resets. Because the update nulls the export
                ' date, a second call for the same date finds no rows. With isTest, only the count
                ' runs and nothing changes.
                If Not isTest Then
                    If Export_ReqSql_Complement <> "" Then
                        ' Sets the LA_ZU_EXPORTER field to 'N', empties the LA_ZU_ETATEXPORT
                        ' field, and nulls the export date and export ID fields. The
                        ' LA_ZU_AEXPORTER flag stays 'Y'.
                        OR2.DoQuery("Update ""O" & _
                                                    UDT.TableName & """ set ""U_" & _
                                                    FT.LA_ZU_EXPORTER & """='N' , ""U_" & _
                                                    FT.LA_ZU_ETATEXPORT & """ ='' , ""U_" & _
                                                    FT.LA_ZU_DATEEXPORT & """ =null, ""U_" & _
                                                    FT.LA_ZU_IDEXPORT & """ =null  where ""U_" & _
                                                    FT.LA_ZU_DATEEXPORT & """ is not null and ""U_" & _
                                                    FT.LA_ZU_DATEEXPORT & """>'19500101' and YEAR(""U_" & FT.LA_ZU_DATEEXPORT & """)=" & _
                                                   ExpDate.Year.ToString & " and MONTH(""U_" & FT.LA_ZU_DATEEXPORT & """)=" & ExpDate.Month.ToString & " and DAY" & _
                                                   IIf(IsB1HVersion, "OFMONTH", "") & "(""U_" & FT.LA_ZU_DATEEXPORT & """)=" & ExpDate.Day.ToString & _
                                                   " and ""U_" & FT.LA_ZU_AEXPORTER & """='Y' " & _
                                                   IIf(FT.DocServiceExportable, "", "and ""DocType""='I'") & _
                                                   " and (" & Export_ReqSql_Complement & ") ")
                    Else
                        OR2.DoQuery("Update ""O" & UDT.TableName & """ set ""U_" & FT.LA_ZU_EXPORTER & """='N' , ""U_" & FT.LA_ZU_ETATEXPORT & _
                                    """ ='' , ""U_" & FT.LA_ZU_DATEEXPORT & """ =null, ""U_" & FT.LA_ZU_IDEXPORT & """ =null  where ""U_" & _
                                    FT.LA_ZU_DATEEXPORT & """ is not null and ""U_" & FT.LA_ZU_DATEEXPORT & """>'19500101' and YEAR(""U_" & FT.LA_ZU_DATEEXPORT & """)=" & _
                                    ExpDate.Year.ToString & " and MONTH(""U_" & FT.LA_ZU_DATEEXPORT & """)=" & ExpDate.Month.ToString & " and DAY" & _
                                    IIf(IsB1HVersion, "OFMONTH", "") & "(""U_" & FT.LA_ZU_DATEEXPORT & """)=" & ExpDate.Day.ToString & _
                                    " and ""U_" & FT.LA_ZU_AEXPORTER & """='Y' " & _
                                    IIf(FT.DocServiceExportable, "", "and ""DocType""='I'") & _
                                    " ")
                    End If
                End If
                ' OR1 holds the result of the count, which ran before the update, so the value
                ' read here is the pre-update count.
                i = OR1.Fields.Item(0).Value
                modFileFormatTools.ReleaseComObject(OR1)
                modFileFormatTools.ReleaseComObject(OR2)
                Return i

            Catch ex As Exception
                modFileFormatTools.ReleaseComObject(OR1)
                modFileFormatTools.ReleaseComObject(OR2)
                Throw ex
            End Try


        Catch EX As Exception
            Me.LastErrorSource = EX.Source
            Me.LastErrorCode = -1
            Me.LastErrorDescription = EX.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same steps as the date overload, but documents are selected by the LA_ZU_IDEXPORT field
    ''' equal to ExpNum instead of by export date. The return value and error handling are
    ''' identical.
    ''' </summary>
    Public Function Reactive(ByVal ExpNum As Integer, Optional ByVal isTest As Boolean = False) As Integer
        Try
            Me.LastErrorSource = ""
            Me.LastErrorCode = 0
            Me.LastErrorDescription = ""
            Me.Exported = New Hashtable
            Me.NotExported = New Hashtable
            B1_EDI_FileFormat.clsDocTypeDefinition.LoadDocDefinition()

            Dim oComp As SAPbobsCOM.Company
            Dim OR1, OR2 As SAPbobsCOM.Recordset
            Dim i As Integer
            oComp = GetConnection(Sap_DB, Sap_Log, Sap_Pass, Nothing, False)
            Dim UDT As B1_EDI_FileFormat.clsDocTypeDefinition = B1_EDI_FileFormat.clsDocTypeDefinition.DocList(Export_input_doctype)

            OR1 = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            OR2 = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                Dim FT As B1_EDI_FileFormat.clsFileFormatType = Nothing
                For Each fmt As B1_EDI_FileFormat.clsFileFormatType In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                    If fmt.FormatID = Export_Output_fileType Then FT = fmt
                Next
                If FT Is Nothing Then Throw New Exception("L'interpréteur de format n'a pas été trouvé !")

                If Export_ReqSql_Complement <> "" Then
                    ' There is no date condition here. The export number alone identifies the run,
                    ' together with the 'Y' flag, the optional DocType 'I' filter and the SQL
                    ' complement.
                    OR1.DoQuery("Select count(*) from ""O" & _
                                               UDT.TableName & """ where ""U_" & _
                                               FT.LA_ZU_IDEXPORT & """ =" & ExpNum.ToString & " and ""U_" & _
                                               FT.LA_ZU_AEXPORTER & """='Y' " & _
                                               IIf(FT.DocServiceExportable, "", "and ""DocType""='I'") & _
                                               " and (" & Export_ReqSql_Complement & ")")
                Else
                    OR1.DoQuery("Select count(*) from ""O" & _
                                               UDT.TableName & """ where ""U_" & _
                                               FT.LA_ZU_IDEXPORT & """ =" & ExpNum.ToString & " and ""U_" & _
                                               FT.LA_ZU_AEXPORTER & """='Y' " & _
                                              IIf(FT.DocServiceExportable, "", "and ""DocType""='I'"))
                End If

                ' The update clears the same four fields, including LA_ZU_IDEXPORT, which is used
                ' in the filter. Running it again with the same ExpNum therefore finds no rows and
                ' returns 0.
                If Not isTest Then
                    If Export_ReqSql_Complement <> "" Then
                        OR2.DoQuery("Update ""O" & _
                                                    UDT.TableName & """ set ""U_" & _
                                                    FT.LA_ZU_EXPORTER & """='N' , ""U_" & _
                                                    FT.LA_ZU_ETATEXPORT & """ ='' , ""U_" & _
                                                    FT.LA_ZU_DATEEXPORT & """ =null, ""U_" & _
                                                    FT.LA_ZU_IDEXPORT & """ =null  where ""U_" & _
                                                    FT.LA_ZU_IDEXPORT & """ =" & ExpNum.ToString & " and ""U_" & _
                                                    FT.LA_ZU_AEXPORTER & """='Y' " & _
                                                    IIf(FT.DocServiceExportable, "", "and ""DocType""='I'") & _
                                                    " and (" & Export_ReqSql_Complement & ")")
                    Else
                        OR2.DoQuery("Update ""O" & _
                                                    UDT.TableName & """ set ""U_" & _
                                                    FT.LA_ZU_EXPORTER & """='N' , ""U_" & _
                                                    FT.LA_ZU_ETATEXPORT & """ ='' , ""U_" & _
                                                    FT.LA_ZU_DATEEXPORT & """ =null, ""U_" & _
                                                    FT.LA_ZU_IDEXPORT & """ =null  where ""U_" & _
                                                    FT.LA_ZU_IDEXPORT & """ =" & ExpNum.ToString & " and ""U_" & _
                                                    FT.LA_ZU_AEXPORTER & """='Y' " & _
                                                    IIf(FT.DocServiceExportable, "", "and ""DocType""='I'"))
                    End If
                End If
                ' As in the date overload, this is the count taken before the update ran.
                i = OR1.Fields.Item(0).Value
                modFileFormatTools.ReleaseComObject(OR1)
                modFileFormatTools.ReleaseComObject(OR2)
                Return i

            Catch ex As Exception
                modFileFormatTools.ReleaseComObject(OR1)
                modFileFormatTools.ReleaseComObject(OR2)
                Throw ex
            End Try


        Catch EX As Exception
            Me.LastErrorSource = EX.Source
            Me.LastErrorCode = -1
            Me.LastErrorDescription = EX.Message
            Return -1
        End Try
    End Function

End Class
