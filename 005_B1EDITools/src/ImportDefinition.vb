' Holds the configuration of one EDI import into an SAP Business One company: connection, source
' file format, which documents to find and generate, report printing, saving and mailing, and
' error-notification routing. It persists itself through custom SOAP serialization, and the
' deserialization constructor supplies defaults for keys missing from older streams. At run time,
' GetFiles and GetFile hand out files from the save directory, using a timestamped .tmp rename as
' an in-progress marker. GetParams locates the SAP source document and prepares the destination
' object, and RePrint produces Crystal reports for documents whose print-status field is still
' 'N'. RePrint, Install and isvalid report failures through the LastError fields, while GetParams,
' the single-document RePrint and DoCheckImports throw.
Imports B1_EDI_FileFormat
Imports IXVINOR_ClassLib
Imports System.Collections.ObjectModel

<Serializable()> Partial Public Class ImportDefinition
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Filled by RePrint, Install and isvalid when they fail; RePrint resets all three at the start
    ''' of each run, and isvalid resets only the description.
    ''' </summary>
    Public LastErrorSource As String
    Public LastErrorCode As Integer
    Public LastErrorDescription As String

    Public Imported As Integer
    Public NotImported As Integer

    Private NAME As String
    Private DB As String
    Private DB_LOG As String
    ''' <summary>
    ''' Holds the encrypted text, never the clear password; only the Sap_Pass accessors convert
    ''' between the two forms.
    ''' </summary>
    Private DB_PASS As String
    Private FILETYPE As String
    Private FILESAVEDIR As String
    Private IMPORT_DOC_TYPE As String
    Private BASEDOCTYPE As String
    ''' <summary>
    ''' Chooses how GetParams, RePrint and isvalid behave: NewDoc skips the source lookup, and
    ''' UpdateDoc disables report generation and its checks.
    ''' </summary>
    Private Action As enTypeAction
    Private OPENFILETYPEGEN As String
    Private OPENRPT As String
    ''' <summary>
    ''' Maps an Integer key to a CorrespondanceDoc. The loops in GetParams and RePrint read keys 0
    ''' to Count-1, so entries are expected under consecutive keys starting at 0.
    ''' </summary>
    Private ALTERNATIVEDOCGEN As New Hashtable
    Private PRINTDOC As Boolean
    Private PRINTER As String
    ''' <summary>
    ''' Defaults to one copy; Report_PrintCount keeps the stored value at 1 or more.
    ''' </summary>
    Private PRINTcount As Integer = 1
    Private SAVEDOC As Boolean
    Private REPSAVE As String
    Private BCLERRDIR As String
    Private EMAILDOC As Boolean
    Private EMAILADRDST As String
    Private EMAILADRERR As String
    Private SENDERR As Boolean
    Private BCLERR As Boolean
    Private EMAILCOPIEERR As String
    Private EMAILADRERRPRE As String
    Private SENDERRPRE As Boolean
    Private BCLERRPRE As Boolean
    Private EMAILCOPIEERRPRE As String
    Private EMAILADRERRSBO As String
    Private SENDERRSBO As Boolean
    Private BCLERRSBO As Boolean
    Private EMAILCOPIEERRSBO As String

    Private ACTIF As Boolean
    ''' <summary>
    ''' Created on first read of Import_ExecProperties, or replaced by the deserialized value.
    ''' </summary>
    Private EXECPROP As ExecutionProperties
    Private GENERE_DRAFT As Boolean
    Public Import_Export As String
    Private SUBTRACTTAXES As Boolean = False
    Private COPY_TXT_ITEMS As Boolean = False
    ''' <summary>
    ''' "-" is also the default restored when a stream lacks the text-item keys.
    ''' </summary>
    Private TXT_ITEMS As String = "-"
    Private SOURCES As New Microsoft.VisualBasic.Collection
 
    Public Property Import_Name() As String
        Get
            Import_Name = NAME
        End Get
        Set(ByVal value As String)
            NAME = value
        End Set
    End Property
    Public Property Sap_DB() As String
        Get
            Sap_DB = DB
        End Get
        Set(ByVal value As String)
            DB = value
        End Set
    End Property
    Public Property Sap_Log() As String
        Get
            Sap_Log = DB_LOG
        End Get
        Set(ByVal value As String)
            DB_LOG = value
        End Set
    End Property
    Public Property Sap_Pass() As String
        Get
            ' Decrypts on every read and encrypts on every write with Objets.StrDecrypt and
            ' StrCrypt. Code that assigns DB_PASS directly, as the deserialization constructor
            ' does, must therefore supply text that is already encrypted, or it would be encrypted
            ' twice.
            Sap_Pass = Objets.StrDecrypt(DB_PASS, "ENCRYPTION_KEY_PLACEHOLDER", False)
        End Get
        Set(ByVal value As String)
            DB_PASS = Objets.StrCrypt(value, "ENCRYPTION_KEY_PLACEHOLDER")
        End Set
    End Property
    Public Property Import_Input_EdiFileType() As String
        Get
            Import_Input_EdiFileType = FILETYPE
        End Get
        Set(ByVal value As String)
            FILETYPE = value
        End Set
    End Property

    Public Property Import_Dir_Save_ImportFile() As String
        Get
            Import_Dir_Save_ImportFile = FILESAVEDIR
        End Get
        Set(ByVal value As String)
            FILESAVEDIR = value
        End Set
    End Property

    Public Property Import_Input_EdiDocType() As String
        Get
            Import_Input_EdiDocType = IMPORT_DOC_TYPE
        End Get
        Set(ByVal value As String)
            IMPORT_DOC_TYPE = value
        End Set
    End Property
    Public Property Import_SapBased_DocType() As String
        Get
            Import_SapBased_DocType = BASEDOCTYPE
        End Get
        Set(ByVal value As String)
            BASEDOCTYPE = value
        End Set
    End Property

    Public Property Import_Action() As enTypeAction
        Get
            Import_Action = Action
        End Get
        Set(ByVal value As enTypeAction)
            Action = value
        End Set
    End Property
    Public Property Import_SapGenere_DocType() As String
        Get
            Import_SapGenere_DocType = OPENFILETYPEGEN
        End Get
        Set(ByVal value As String)
            OPENFILETYPEGEN = value
        End Set
    End Property
    Public Property Import_SapGenere_RptFile() As String
        Get
            Import_SapGenere_RptFile = OPENRPT
        End Get
        Set(ByVal value As String)
            OPENRPT = value
        End Set
    End Property
    ''' <summary>
    ''' Default indexed property. The getter throws IndexOutOfRangeException when the key has no
    ''' entry or the table was cleared. The setter recreates the table and adds an empty
    ''' CorrespondanceDoc as needed, so the three alternative properties for one key can be set in
    ''' any order.
    ''' </summary>
    Default Public Property Import_AlternativeSapBase_DocType(ByVal i As Integer)
        Get
            If ALTERNATIVEDOCGEN Is Nothing OrElse ALTERNATIVEDOCGEN(i) Is Nothing Then
                Throw New System.IndexOutOfRangeException("L'index est en dehors du tableau")
            End If
            Return CType(ALTERNATIVEDOCGEN(i), CorrespondanceDoc).BaseDocType
        End Get
        Set(ByVal value)
            If ALTERNATIVEDOCGEN Is Nothing Then ALTERNATIVEDOCGEN = New Hashtable
            If ALTERNATIVEDOCGEN(i) Is Nothing Then
                ALTERNATIVEDOCGEN.Add(i, New CorrespondanceDoc)
            End If
            CType(ALTERNATIVEDOCGEN(i), CorrespondanceDoc).BaseDocType = value
        End Set
    End Property
    ''' <summary>
    ''' Target document type generated for alternative i; it follows the same missing-key and
    ''' auto-create rules as the default property.
    ''' </summary>
    Public Property Import_AlternativeSapGenere_DocType(ByVal i As Integer)
        Get
            If ALTERNATIVEDOCGEN Is Nothing OrElse ALTERNATIVEDOCGEN(i) Is Nothing Then
                Throw New System.IndexOutOfRangeException("L'index est en dehors du tableau")
            End If
            Return CType(ALTERNATIVEDOCGEN(i), CorrespondanceDoc).TargetDocType
        End Get
        Set(ByVal value)
            If ALTERNATIVEDOCGEN Is Nothing Then ALTERNATIVEDOCGEN = New Hashtable
            If ALTERNATIVEDOCGEN(i) Is Nothing Then
                ALTERNATIVEDOCGEN.Add(i, New CorrespondanceDoc)
            End If
            CType(ALTERNATIVEDOCGEN(i), CorrespondanceDoc).TargetDocType = value
        End Set
    End Property
    ''' <summary>
    ''' Report file for alternative i; an empty value makes RePrint skip that alternative.
    ''' </summary>
    Public Property Import_AlternativeSap_RptFile(ByVal i As Integer)
        Get
            If ALTERNATIVEDOCGEN Is Nothing OrElse ALTERNATIVEDOCGEN(i) Is Nothing Then
                Throw New System.IndexOutOfRangeException("L'index est en dehors du tableau")
            End If
            Return CType(ALTERNATIVEDOCGEN(i), CorrespondanceDoc).RPTFile
        End Get
        Set(ByVal value)
            If ALTERNATIVEDOCGEN Is Nothing Then ALTERNATIVEDOCGEN = New Hashtable
            If ALTERNATIVEDOCGEN(i) Is Nothing Then
                ALTERNATIVEDOCGEN.Add(i, New CorrespondanceDoc)
            End If
            CType(ALTERNATIVEDOCGEN(i), CorrespondanceDoc).RPTFile = value
        End Set
    End Property
    Public Sub Import_AlternativeSapBase_Clear()
        ' Setting the table to Nothing rather than emptying it is tolerated by every accessor:
        ' Count reports 0 and the next setter builds a new table.
        ALTERNATIVEDOCGEN = Nothing
    End Sub
    Public ReadOnly Property Import_AlternativeSapBase_Count() As Integer
        Get
            If ALTERNATIVEDOCGEN Is Nothing Then Return 0
            Return ALTERNATIVEDOCGEN.Count
        End Get
    End Property

    Public Property Report_PrintReports() As Boolean
        Get
            Report_PrintReports = PRINTDOC
        End Get
        Set(ByVal value As Boolean)
            PRINTDOC = value
        End Set
    End Property
    ''' <summary>
    ''' Returns an empty string while printing is disabled, whatever printer is stored.
    ''' </summary>
    Public Property Report_Printer() As String
        Get
            If Report_PrintReports Then
                Report_Printer = PRINTER
            Else
                Return ""
            End If

        End Get
        Set(ByVal value As String)
            PRINTER = value
        End Set
    End Property
    ''' <summary>
    ''' Clamps to at least one copy both when storing and when reading. For example, setting 0 or -3
    ''' stores 1, and a stored value of 0 still reads as 1.
    ''' </summary>
    Public Property Report_PrintCount() As Integer
        Get
            If PRINTcount > 0 Then
                Return PRINTcount
            Else
                Return 1
            End If
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                PRINTcount = value
            Else
                PRINTcount = 1
            End If
        End Set
    End Property
    Public Property Report_SaveReports() As Boolean
        Get
            Report_SaveReports = SAVEDOC
        End Get
        Set(ByVal value As Boolean)
            SAVEDOC = value
        End Set
    End Property
    ''' <summary>
    ''' Like Report_Printer, this yields an empty string when saving is off. isvalid relies on that
    ''' pairing to reject an enabled option with no directory.
    ''' </summary>
    Public Property Report_SaveDir() As String
        Get
            If Report_SaveReports Then
                Return REPSAVE
            Else
                Return ""
            End If

        End Get
        Set(ByVal value As String)
            REPSAVE = value
        End Set
    End Property
    ''' <summary>
    ''' Network directory of the error loop. GetFiles pulls files back from its ForRetry subfolder,
    ''' and isvalid requires it to start with \\ when any loop option is enabled.
    ''' </summary>
    Public Property Boucle_ErrDir() As String
        Get
            Boucle_ErrDir = BCLERRDIR
        End Get
        Set(ByVal value As String)
            BCLERRDIR = value
        End Set
    End Property
    Public Property Report_SendReports() As Boolean
        Get
            Report_SendReports = EMAILDOC
        End Get
        Set(ByVal value As Boolean)
            EMAILDOC = value
        End Set
    End Property
    ''' <summary>
    ''' Empty while report mailing is disabled.
    ''' </summary>
    Public Property Report_Send_Adr() As String
        Get
            If Report_SendReports Then
                Return EMAILADRDST
            Else
                Return ""
            End If

        End Get
        Set(ByVal value As String)
            EMAILADRDST = value
        End Set
    End Property
    Public Property Error_Sys_Adr() As String
        Get
            Error_Sys_Adr = EMAILADRERR
        End Get
        Set(ByVal value As String)
            EMAILADRERR = value
        End Set
    End Property
    Public Property Error_Sys_Send() As Boolean
        Get
            Error_Sys_Send = SENDERR
        End Get
        Set(ByVal value As Boolean)
            SENDERR = value
        End Set
    End Property
    Public Property Error_Sys_Boucle() As Boolean
        Get
            Error_Sys_Boucle = BCLERR
        End Get
        Set(ByVal value As Boolean)
            BCLERR = value
        End Set
    End Property
    Public Property Error_Sys_Copie() As String
        Get
            Error_Sys_Copie = EMAILCOPIEERR
        End Get
        Set(ByVal value As String)
            EMAILCOPIEERR = value
        End Set
    End Property
    Public Property Error_Prestataire_Adr() As String
        Get
            Error_Prestataire_Adr = EMAILADRERRPRE
        End Get
        Set(ByVal value As String)
            EMAILADRERRPRE = value
        End Set
    End Property
    Public Property Error_Prestataire_Send() As Boolean
        Get
            Error_Prestataire_Send = SENDERRPRE
        End Get
        Set(ByVal value As Boolean)
            SENDERRPRE = value
        End Set
    End Property
    Public Property Error_Prestataire_Boucle() As Boolean
        Get
            Error_Prestataire_Boucle = BCLERRPRE
        End Get
        Set(ByVal value As Boolean)
            BCLERRPRE = value
        End Set
    End Property
    Public Property Error_Prestataire_Copie() As String
        Get
            Error_Prestataire_Copie = EMAILCOPIEERRPRE
        End Get
        Set(ByVal value As String)
            EMAILCOPIEERRPRE = value
        End Set
    End Property
    Public Property Error_SBO_Adr() As String
        Get
            Error_SBO_Adr = EMAILADRERRSBO
        End Get
        Set(ByVal value As String)
            EMAILADRERRSBO = value
        End Set
    End Property
    Public Property Error_SBO_Send() As Boolean
        Get
            Error_SBO_Send = SENDERRSBO
        End Get
        Set(ByVal value As Boolean)
            SENDERRSBO = value
        End Set
    End Property
    Public Property Error_SBO_Boucle() As Boolean
        Get
            Error_SBO_Boucle = BCLERRSBO
        End Get
        Set(ByVal value As Boolean)
            BCLERRSBO = value
        End Set
    End Property
    Public Property Error_SBO_Copie() As String
        Get
            Error_SBO_Copie = EMAILCOPIEERRSBO
        End Get
        Set(ByVal value As String)
            EMAILCOPIEERRSBO = value
        End Set
    End Property


    Public Property Import_Actif() As Boolean
        Get
            Import_Actif = ACTIF
        End Get
        Set(ByVal value As Boolean)
            ACTIF = value
        End Set
    End Property
    Public ReadOnly Property Import_ExecProperties() As ExecutionProperties
        Get
            ' Created lazily, so callers can always configure the returned object without a null
            ' check.
            If EXECPROP Is Nothing Then
                EXECPROP = New ExecutionProperties
            End If
            Import_ExecProperties = EXECPROP
        End Get
    End Property
    Public Property Import_SapGenere_Draft() As Boolean
        Get
            Import_SapGenere_Draft = GENERE_DRAFT
        End Get
        Set(ByVal value As Boolean)
            GENERE_DRAFT = value
        End Set
    End Property
    Public Property Import_TaxesSubtract() As Boolean
        Get
            Import_TaxesSubtract = SUBTRACTTAXES
        End Get
        Set(ByVal value As Boolean)
            SUBTRACTTAXES = value
        End Set
    End Property
    Public Property Import_CopieTexteItems() As Boolean
        Get
            Import_CopieTexteItems = COPY_TXT_ITEMS
        End Get
        Set(ByVal value As Boolean)
            COPY_TXT_ITEMS = value
        End Set
    End Property

    Public Property Import_ListTexteItems() As String
        Get
            Import_ListTexteItems = TXT_ITEMS
        End Get
        Set(ByVal value As String)
            TXT_ITEMS = value
        End Set
    End Property

    Public Property Import_Sources() As Microsoft.VisualBasic.Collection
        Get
            Return SOURCES
        End Get
        Set(ByVal value As Microsoft.VisualBasic.Collection)
            SOURCES = value
        End Set
    End Property


    ''' <summary>
    ''' Fonction permettant la sérialisation de l'objet
    ''' </summary>
    ''' <returns>Object au format XML</returns>
    Public Function ToXML() As String
        ' Serializes through GetObjectData below with the SOAP formatter, then decodes the
        ' stream's buffer as UTF-8 to return the text.
        Dim s As New IO.MemoryStream
        Dim f As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        f.Serialize(s, Me)
        Return Text.Encoding.UTF8.GetString(s.GetBuffer)
    End Function

    ''' <summary>
    ''' Méthode permettant de convertir le fichier XML en objet
    ''' </summary>
    ''' <param name="sXML">fichier XML</param>
    ''' <returns>Objet</returns>
    Public Shared Function FromXML(ByVal sXML As String) As ImportDefinition
        Dim f As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        ' The byte array is sized from the character count (upper bound Length*2) before UTF-8
        ' encoding; the formatter then reads the SOAP envelope from the start of this buffer.
        Dim s() As Byte = New Byte(sXML.Length * 2) {}
        Text.Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, s, 0)
        Dim m As New IO.MemoryStream(s)
        ' Uses XsdString type formatting before deserializing, which ends in the ISerializable
        ' constructor below.
        f.TypeFormat = System.Runtime.Serialization.Formatters.FormatterTypeStyle.XsdString
        FromXML = f.Deserialize(m)
    End Function


    ''' <summary>
    ''' Writes every setting under a fixed key read back by the constructor. Several values go
    ''' through their property getters, so a disabled option stores an empty printer, save directory
    ''' or mail address, and the print count is stored as at least 1. Any exception while adding
    ''' values is caught and ignored, so the stream then holds only the keys added before it.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            info.AddValue("NAME", Import_Name)
            info.AddValue("DB", Sap_DB)
            info.AddValue("DB_LOG", Sap_Log)
            ' Stores the encrypted text itself, so the clear password is never written to the
            ' stream.
            info.AddValue("DB_PASS", DB_PASS)
            info.AddValue("BASEDOCTYPE", Import_SapBased_DocType)
            info.AddValue("FILESAVEDIR", Import_Dir_Save_ImportFile)
            info.AddValue("FILETYPE", Import_Input_EdiFileType)
            info.AddValue("OPENFILETYPEGEN", Import_SapGenere_DocType)
            info.AddValue("OPENRPT", Import_SapGenere_RptFile)
            info.AddValue("ALTERNATIVEDOCGEN", ALTERNATIVEDOCGEN)
            info.AddValue("PRINTDOC", Report_PrintReports)
            info.AddValue("PRINTER", Report_Printer)
            info.AddValue("PRINTcount", Report_PrintCount)
            info.AddValue("SAVEDOC", Report_SaveReports)
            info.AddValue("REPSAVE", Report_SaveDir)
            info.AddValue("EMAILDOC", Report_SendReports)
            info.AddValue("EMAILADRDST", Report_Send_Adr)
            info.AddValue("EMAILADRERR", Error_Sys_Adr)
            info.AddValue("ACTIF", Import_Actif)
            info.AddValue("IMPORT_DOC_TYPE", Import_Input_EdiDocType)
            info.AddValue("Action", Import_Action)
            info.AddValue("EXECPROP", Import_ExecProperties)
            info.AddValue("EXPORT", Import_Export)
            info.AddValue("BCLERRDIR", BCLERRDIR)
            info.AddValue("SENDERR", SENDERR)
            info.AddValue("BCLERR", BCLERR)
            info.AddValue("EMAILCOPIEERR", EMAILCOPIEERR)
            info.AddValue("EMAILADRERRPRE", EMAILADRERRPRE)
            info.AddValue("SENDERRPRE", SENDERRPRE)
            info.AddValue("BCLERRPRE", BCLERRPRE)
            info.AddValue("EMAILCOPIEERRPRE", EMAILCOPIEERRPRE)
            info.AddValue("EMAILADRERRSBO", EMAILADRERRSBO)
            info.AddValue("SENDERRSBO", SENDERRSBO)
            info.AddValue("BCLERRSBO", BCLERRSBO)
            info.AddValue("EMAILCOPIEERRSBO", EMAILCOPIEERRSBO)
            info.AddValue("GENERE_DRAFT", GENERE_DRAFT)
            info.AddValue("SUBTRACTTAXES", SUBTRACTTAXES)
            info.AddValue("COPY_TXT_ITEMS", COPY_TXT_ITEMS)
            info.AddValue("TXT_ITEMS", TXT_ITEMS)
            info.AddValue("SOURCES", SOURCES)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads settings in groups, each in its own Try block. Keys added to the stream at different
    ''' times fall back to defaults when absent instead of failing the whole load. Field
    ''' initializers have already run here, which is why ALTERNATIVEDOCGEN.GetType and
    ''' SOURCES.GetType can be used before the values are read.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            Import_Name = info.GetString("NAME")
            Sap_DB = info.GetString("DB")
            Sap_Log = info.GetString("DB_LOG")
            ' Assigned to the field, bypassing the Sap_Pass setter, because the stream already
            ' holds encrypted text.
            DB_PASS = info.GetString("DB_PASS")
            Import_SapBased_DocType = info.GetString("BASEDOCTYPE")
            Import_Dir_Save_ImportFile = info.GetString("FILESAVEDIR")
            Import_Input_EdiFileType = info.GetString("FILETYPE")
            Import_SapGenere_DocType = info.GetString("OPENFILETYPEGEN")
            Import_SapGenere_RptFile = info.GetString("OPENRPT")
            ALTERNATIVEDOCGEN = CType(info.GetValue("ALTERNATIVEDOCGEN", ALTERNATIVEDOCGEN.GetType), Hashtable)
            Report_PrintReports = info.GetBoolean("PRINTDOC")
            Report_Printer = info.GetString("PRINTER")
            Report_SaveReports = info.GetBoolean("SAVEDOC")
            Report_SaveDir = info.GetString("REPSAVE")
            Report_SendReports = info.GetBoolean("EMAILDOC")
            Report_Send_Adr = info.GetString("EMAILADRDST")
            Error_Sys_Adr = info.GetString("EMAILADRERR")
            Import_Actif = info.GetBoolean("ACTIF")
            Import_Input_EdiDocType = info.GetString("IMPORT_DOC_TYPE")
            EXECPROP = New ExecutionProperties()
            ' Replaced at once by the stored object; the temporary instance only supplies the type
            ' passed to GetValue.
            EXECPROP = CType(info.GetValue("EXECPROP", EXECPROP.GetType), ExecutionProperties)

            ' A stream without the EXPORT key leaves Import_Export empty.
            Try
                Import_Export = info.GetString("EXPORT")
            Catch exReadEtape As Exception
                Import_Export = ""
            End Try
            Try
                ' If the stream has no Action key, the boolean CreateDoc key decides: True gives
                ' TransformeDoc and False gives UpdateDoc. If that key is missing as well, the
                ' exception reaches the outer handler, which also picks TransformeDoc.
                Import_Action = info.GetInt32("Action")
            Catch
                If info.GetBoolean("CreateDoc") Then
                    Import_Action = enTypeAction.TransformeDoc
                Else
                    Import_Action = enTypeAction.UpdateDoc
                End If
            End Try

        Catch ex As Exception
            ' Any failure earlier in this block lands here, skipping the remaining reads of the
            ' block, and the action defaults to TransformeDoc.
            Import_Action = enTypeAction.TransformeDoc
        End Try
        Try
            Report_PrintCount = info.GetInt32("PRINTcount")
        Catch ex As Exception
            Report_PrintCount = 1
        End Try

        Try
            SENDERR = info.GetBoolean("SENDERR")
            EMAILCOPIEERR = info.GetString("EMAILCOPIEERR")
            EMAILADRERRPRE = info.GetString("EMAILADRERRPRE")
            SENDERRPRE = info.GetBoolean("SENDERRPRE")
            EMAILCOPIEERRPRE = info.GetString("EMAILCOPIEERRPRE")
            EMAILADRERRSBO = info.GetString("EMAILADRERRSBO")
            SENDERRSBO = info.GetBoolean("SENDERRSBO")
            EMAILCOPIEERRSBO = info.GetString("EMAILCOPIEERRSBO")
        Catch ex As Exception
            ' If any error-mail key is missing, sending is enabled for all three error kinds. The
            ' provider and SBO addresses reuse the system address EMAILADRERR read earlier, and
            ' all copy addresses are empty.
            SENDERR = True
            EMAILCOPIEERR = ""
            EMAILADRERRPRE = EMAILADRERR
            SENDERRPRE = True
            EMAILCOPIEERRPRE = ""
            EMAILADRERRSBO = EMAILADRERR
            SENDERRSBO = True
            EMAILCOPIEERRSBO = ""
        End Try

        Try
            BCLERR = info.GetBoolean("BCLERR")
            BCLERRPRE = info.GetBoolean("BCLERRPRE")
            BCLERRSBO = info.GetBoolean("BCLERRSBO")
            BCLERRDIR = info.GetString("BCLERRDIR")
        Catch ex As Exception
            ' A stream without the loop keys turns every error-loop option off and clears the loop
            ' directory.
            BCLERR = False
            BCLERRPRE = False
            BCLERRSBO = False
            BCLERRDIR = ""
        End Try

        Try
            GENERE_DRAFT = info.GetBoolean("GENERE_DRAFT")
        Catch ex As Exception
            GENERE_DRAFT = False
        End Try

        Try
            SUBTRACTTAXES = info.GetBoolean("SUBTRACTTAXES")
        Catch ex As Exception
            SUBTRACTTAXES = False
        End Try

        Try
            COPY_TXT_ITEMS = info.GetBoolean("COPY_TXT_ITEMS")
            TXT_ITEMS = info.GetString("TXT_ITEMS")
        Catch ex As Exception
            COPY_TXT_ITEMS = False
            TXT_ITEMS = "-"
        End Try

        Try
            SOURCES = info.GetValue("SOURCES", SOURCES.GetType)
        Catch ex As Exception
            ' Falls back to an empty collection, so Import_Sources never returns Nothing after
            ' loading from a stream.
            SOURCES = New Collection
        End Try
    End Sub
    ''' <summary>
    ''' One alternative route, used when the main base document type finds no match. It records the
    ''' base type to search, the target type to generate, and its report file. It is marked
    ''' serializable because the ALTERNATIVEDOCGEN table holding it is written into the stream.
    ''' </summary>
    <Serializable()> Private Class CorrespondanceDoc
        Public BaseDocType As String
        Public TargetDocType As String
        Public RPTFile As String
    End Class
    ''' <summary>
    ''' The numeric values are what GetObjectData stores and the constructor reads back through
    ''' GetInt32, so existing members must keep their numbers.
    ''' </summary>
    Public Enum enTypeAction
        NewDoc = 1
        UpdateDoc = 2
        TransformeDoc = 3
    End Enum

    ''' <summary>
    ''' Counts the generated documents whose print-status user field is still 'N'. When isTest is
    ''' False, it also passes the document in the current row to the single-document RePrint. It
    ''' returns that count, 0 for UpdateDoc imports, or -1 with the LastError fields filled on any
    ''' exception.
    ''' </summary>
    Public Function RePrint(Optional ByVal isTest As Boolean = False) As Integer
        Try
            LastErrorSource = ""
            LastErrorCode = 0
            LastErrorDescription = ""

            Dim ocomp As SAPbobsCOM.Company
            Dim ors As SAPbobsCOM.Recordset
            ' Document type definitions must be loaded before clsDocTypeDefinition.DocList is used
            ' to turn a type code into a table name.
            clsDocTypeDefinition.LoadDocDefinition()
            ocomp = GetConnection(Sap_DB, Sap_Log, Sap_Pass, Nothing, False)

            If Import_Action = enTypeAction.UpdateDoc Then
                Return 0
            End If

            Dim nbDoc As Integer = 0
            Dim nasSBO As Integer

            Dim oformatDef As clsFileFormatType = Nothing
            ' Scans the whole list without stopping, so if several formats share the ID, the last
            ' one wins.
            For Each ff As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                If ff.FormatID = Import_Input_EdiFileType Then
                    oformatDef = ff
                End If
            Next
            If oformatDef Is Nothing Then
                Throw New Exception("Le format de l'interpréteur n'a pas été trouvé")
            End If
            ors = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If Import_SapGenere_RptFile <> "" Then
                Dim DocTypeDef As clsDocTypeDefinition = CType(clsDocTypeDefinition.DocList(Import_SapGenere_DocType), clsDocTypeDefinition)
                ' Table names are built as "O" plus the definition's TableName. The status column
                ' is "U_" plus the format's print-status field name, whose pending value is 'N'.
                ors.DoQuery("Select ""DocEntry"" from ""O" & DocTypeDef.TableName & """ where ""U_" & oformatDef.LA_ZU_STATUSIMPRESSION & """='N'")
                If Not ors.EoF Then
                    nbDoc = ors.RecordCount
                    ' Only the document in the current row (the first returned) is reprinted per
                    ' run, while nbDoc counts every pending one.
                    If Not isTest Then RePrint(ors.Fields.Item(0).Value.ToString, DocTypeDef, Import_SapGenere_RptFile)
                End If
            End If
            nasSBO = 0
            ' Alternatives are examined only while the recordset sits at end of data, so once the
            ' main type or an earlier alternative yields pending documents, later alternatives are
            ' skipped.
            While ors.EoF And nasSBO < Import_AlternativeSapBase_Count
                If Import_AlternativeSap_RptFile(nasSBO) <> "" Then
                    Dim DocTypeDef As clsDocTypeDefinition = CType(clsDocTypeDefinition.DocList(Import_AlternativeSapGenere_DocType(nasSBO)), clsDocTypeDefinition)
                    ors.DoQuery("Select ""DocEntry"" from ""O" & DocTypeDef.TableName & """ where ""U_" & oformatDef.LA_ZU_STATUSIMPRESSION & """='N'")
                    If Not ors.EoF Then
                        nbDoc += ors.RecordCount
                        If Not isTest Then RePrint(ors.Fields.Item(0).Value.ToString, DocTypeDef, Import_AlternativeSap_RptFile(nasSBO))
                    End If

                End If
                nasSBO += 1
            End While

            Return nbDoc

        Catch ex As Exception
            LastErrorSource = ex.Source
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Loads one document by DocEntry and builds a Crystal viewer command line from the report
    ''' file, the DocKey parameter and the database. It prints, exports, saves or mails the report
    ''' according to the Report_ settings, then sets the print-status field to "O". Any step that
    ''' fails throws, so the status stays pending and the document is picked up again by the next
    ''' RePrint.
    ''' </summary>
    Public Sub RePrint(ByVal DocEntry As String, ByVal DocTypeDef As clsDocTypeDefinition, ByVal RptFile As String)

        Dim ocomp As SAPbobsCOM.Company
        Dim oDoc As SAPbobsCOM.Documents
        ocomp = GetConnection(Sap_DB, Sap_Log, Sap_Pass, Nothing, False)

        oDoc = ocomp.GetBusinessObject(DocTypeDef.ObjType)
        ' GetByKey needs an Integer, so the DocEntry text must be numeric or the conversion
        ' throws.
        If Not oDoc.GetByKey(CType(DocEntry, Integer)) Then
            Throw New Exception("Impossible d'accéder au document")
        End If

        Dim sCmdArgs As String = """" & RptFile & """ /setparm:DocKey@=" & oDoc.DocEntry.ToString & " /setdb:" & Sap_DB
        Dim sDocNum As String = ""
        Dim sDocDesc As String = DocTypeDef.TypeLong
        Dim oformatDef As clsFileFormatType = Nothing
        For Each ff As clsFileFormatType In clsFormatTypeDefinition.FileTypes
            If ff.FormatID = Import_Input_EdiFileType Then
                oformatDef = ff
            End If
        Next
        If oformatDef Is Nothing Then
            Throw New Exception("Le format de l'interpréteur n'a pas été trouvé")
        End If
        If Report_PrintReports Then
            ' The printer name and copy count are appended for printing only; sCmdArgs itself is
            ' left unchanged here, so the export below does not carry them.
            If IXVINOR_CrystalViewer.modMaster.DoPrint(sCmdArgs & " /printto:" & Report_Printer & " /nb:" & Report_PrintCount.ToString) = IXVINOR_CrystalViewer.modMaster.enExportStatut.Erreur Then

                Throw New Exception("L'impression du rapport Crystal pour le document n° " & sDocNum.ToString & " (" & sDocDesc & ") n'a pas fonctionné : " & IXVINOR_CrystalViewer.modMaster.LastErrorString)
            End If
        End If
        sDocNum = oDoc.DocNum.ToString
        If Report_SaveReports Then
            ' The file goes to the report directory when saving is on. Otherwise it goes to a Temp
            ' folder under the application directory, which is created if needed, because mailing
            ' still requires a file to attach.
            sCmdArgs = sCmdArgs & " /exportto:" & Report_SaveDir.Replace("/", "\") & "\"
        Else
            If Not IO.Directory.Exists(My.Application.Info.DirectoryPath.Replace("/", "\") & "\Temp\") Then
                IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath.Replace("/", "\") & "\Temp\")
            End If
            sCmdArgs = sCmdArgs & " /exportto:" & My.Application.Info.DirectoryPath.Replace("/", "\") & "\Temp\"
        End If
        ' Completes the export path with the short type code and DocNum, for example TypeCourt
        ' "FAP" and DocNum 1542 give "FAP_1542.pdf".
        sCmdArgs = sCmdArgs & DocTypeDef.TypeCourt & "_" & sDocNum & ".pdf"
        If Report_SendReports Then
            sCmdArgs = sCmdArgs & " /mailto:" & Report_Send_Adr
            sCmdArgs = sCmdArgs & " /subject:B1-EDI : Notification de création du document n° " & sDocNum.ToString & " (" & sDocDesc & ")"
            sCmdArgs = sCmdArgs & " /body:" & "Veuillez trouver ci-joint un rapport représentant le document créer par le moteur EDI "
        End If
        ' The export is run only when the report must be kept or mailed; printing alone never
        ' creates a PDF.
        If Report_SendReports Or Report_SaveReports Then
            If IXVINOR_CrystalViewer.modMaster.DoExport(sCmdArgs) = IXVINOR_CrystalViewer.modMaster.enExportStatut.Erreur Then
                Throw New Exception("La génération du rapport Crystal pour le document n° " & sDocNum.ToString & " (" & sDocDesc & ") n'a pas fonctionné : " & IXVINOR_CrystalViewer.modMaster.LastErrorString)

            End If
        End If
        ' Marks the document as handled by writing "O" into the same print-status field that
        ' RePrint queries for 'N', then saves it with Update.
        oDoc.UserFields.Fields.Item("U_" & oformatDef.LA_ZU_STATUSIMPRESSION).Value = "O"
        If oDoc.Update <> 0 Then
            Throw New Exception("L'impression du rapport Crystal pour le document n° " & sDocNum.ToString & " (" & sDocDesc & ") a fonctionné mais le statut d'impression n'a pas pu être mis à jour :" & ocomp.GetLastErrorDescription)
        End If

    End Sub

    ''' <summary>
    ''' Parameterless constructor for building a new definition in code; field initializers supply
    ''' the defaults (one print copy, text items "-", empty alternative table and sources).
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Checks the settings in a fixed order and stops at the first failing rule, leaving its
    ''' message in LastErrorDescription. Rules tied to the generated document and its reports are
    ''' skipped for UpdateDoc. Each error kind (system, SBO, provider) needs at least one handling
    ''' option, sending or looping, and an address when sending is chosen.
    ''' </summary>
    Public Function isvalid() As Boolean
        LastErrorDescription = ""
        If Import_Name = "" Then
            LastErrorDescription = "Le nom de l'import n'est pas correct"
            Return False
        End If
        If Import_Input_EdiFileType = "" OrElse Import_Input_EdiDocType = "" Then
            LastErrorDescription = "La définition du fichier source n'est pas correcte"
            Return False
        End If
        If Import_Action <> enTypeAction.UpdateDoc AndAlso Import_SapGenere_DocType = "" Then
            LastErrorDescription = "La définition du document à générer n'est pas correcte"
            Return False
        End If

        ' Sap_Pass is the decrypted value here, so the check applies to the clear password.
        If Sap_DB Is Nothing OrElse Sap_Log Is Nothing OrElse Sap_Pass Is Nothing OrElse Sap_DB = "" OrElse Sap_Log = "" OrElse Sap_Pass = "" Then
            LastErrorDescription = "La définition de la société SAP n'est pas correcte"
            Return False
        End If

        If Import_Dir_Save_ImportFile Is Nothing OrElse Import_Dir_Save_ImportFile = "" Then
            LastErrorDescription = "La définition du repertoire de sauvegarde des fichiers importés n'est pas correcte"
            Return False
        End If


        If Import_Action <> enTypeAction.UpdateDoc AndAlso Report_PrintReports AndAlso Report_Printer = "" Then
            LastErrorDescription = "La définition des paramètres d'impressions n'est pas correcte"
            Return False
        End If

        If Import_Action <> enTypeAction.UpdateDoc AndAlso Report_SaveReports AndAlso Report_SaveDir = "" Then
            LastErrorDescription = "La définition des paramètres de sauvegarde des rapport n'est pas correcte"
            Return False
        End If

        If Import_Action <> enTypeAction.UpdateDoc AndAlso Report_SendReports AndAlso Report_Send_Adr = "" Then
            LastErrorDescription = "La définition des paramètres d'envois des rapport n'est pas correcte"
            Return False
        End If

        If Error_Prestataire_Send = False AndAlso Error_Prestataire_Boucle = False Then
            LastErrorDescription = "Vous devez choisir une option pour la gestion des erreurs prestataire"
            Return False
        End If
        If Error_SBO_Send = False AndAlso Error_SBO_Boucle = False Then
            LastErrorDescription = "Vous devez choisir une option pour la gestion des erreurs SBO"
            Return False
        End If
        If Error_Sys_Send = False AndAlso Error_Sys_Boucle = False Then
            LastErrorDescription = "Vous devez choisir une option pour la gestion des erreurs système"
            Return False
        End If
        If Error_Sys_Send And Error_Sys_Adr = "" Then
            LastErrorDescription = "La définition de l'adresse e-mail pour les erreurs systeme n'est pas valide"
            Return False
        End If
        If Error_SBO_Send And Error_SBO_Adr = "" Then
            LastErrorDescription = "La définition de l'adresse e-mail pour les erreurs SBO n'est pas valide"
            Return False
        End If
        If Error_Prestataire_Send And Error_Prestataire_Adr = "" Then
            LastErrorDescription = "La définition de l'adresse e-mail pour les erreurs prestataire n'est pas valide"
            Return False
        End If

        If Error_Sys_Boucle OrElse Error_Prestataire_Boucle OrElse Error_SBO_Boucle Then
            ' Any enabled loop option requires a UNC path such as \\server\share; a local path
            ' such as C:\err is rejected.
            If Not Boucle_ErrDir.StartsWith("\\") Then
                LastErrorDescription = "La définition du répertoire de la boucle d'erreur n'est pas valide. Veuillez vérifer que le chemin saisi est bien un chemin réseau."
                Return False
            End If
        End If


        Return True
    End Function

    ''' <summary>
    ''' Import log path: the RepLogImport setting folder plus "\FileImported_", the cleaned import
    ''' name, and ".log".
    ''' </summary>
    Private ReadOnly Property ImportLogFile As String
        Get
            Return Objets.GlobalGetSetting("B1-EDI", "ConfigCon", "RepLogImport", "", Nothing) + "\FileImported_" + IXVINOR_ClassLib.Objets.CleanNomFichier(Me.Import_Name) + ".log"
        End Get
    End Property
    Private ReadOnly Property SaveImportLogFile As String
        Get
            ' Archive name for the same log, with a timestamp down to the minute inserted after
            ' "Save_".
            Return Objets.GlobalGetSetting("B1-EDI", "ConfigCon", "RepLogImport", "", Nothing) + "\Save_" + Format(Now, "yyyyMMdd_HHmm") + "_FileImported_" + IXVINOR_ClassLib.Objets.CleanNomFichier(Me.Import_Name) + ".log"
        End Get
    End Property
    ''' <summary>
    ''' Checks that documents recorded as imported really exist in SAP. It runs only when the
    ''' CheckImport setting is on and, unless pManuel is True, only when the daily schedule built
    ''' from HeureCheckImport (default "21:00") and LastCheckImport says it is due. Missing
    ''' documents are mailed to the system error address, and the log is archived, or deleted when
    ''' everything was found.
    ''' </summary>
    Public Sub DoCheckImports(ByVal pManuel As Boolean)
        If Not CBool(Objets.GlobalGetSetting("B1-EDI", "ConfigCon", "CheckImport", False, Nothing)) Then Return
        Dim oex As New ExecutionProperties
        oex.ExecutionType = ExecutionProperties.Exec_Type.Planifié
        oex.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_jour
        oex.PlanifTime = Objets.GlobalGetSetting("B1-EDI", "ConfigCon", "HeureCheckImport", "21:00", Nothing)
        Dim dte As Date = Objets.GlobalGetSetting("B1-EDI", "ConfigCon", "LastCheckImport", Nothing, Nothing)
        ' A missing LastCheckImport setting leaves LastExecution unset, so isExecutable decides
        ' without a previous run.
        If dte <> Nothing Then oex.LastExecution = dte
        If Not pManuel AndAlso Not oex.isExecutable() Then Return
        Dim fromat As clsFileFormatType = Nothing
        For Each ff As clsFileFormatType In clsFormatTypeDefinition.FileTypes
            If ff.FormatID = Import_Input_EdiFileType Then
                fromat = ff
            End If
        Next
        If fromat Is Nothing Then
            Throw New Exception("Le format '" & Import_Input_EdiFileType & "' n'a pas été trouvé dans la liste des formats disponible")
        End If
        If IO.File.Exists(ImportLogFile) Then
            Add_ServiceLogs("Vérification des imports pour """ & Import_Name & """", False)
            Dim leFile As String = IXVINOR_ClassLib.Objets.FileRead(ImportLogFile, False, True, Nothing, True)
            ' Each non-empty, trimmed line is expected as file|table|object type|DocEntry, read by
            ' position 0, 1, 2 and 3.
            Dim filelst() As String = leFile.Split(vbCrLf)
            Dim l As String
            Dim oconnection As ADODB.Connection
            oconnection = GetADOConnection(Sap_DB)
            Dim lst As String = ""
            Dim rs As ADODB.Recordset
            Dim hash As New Hashtable
            For Each l In filelst
                If l.Trim <> "" Then
                    Dim OneLine() As String = l.Trim.Split("|")
                    Dim VNTable As String = OneLine.GetValue(1).ToString.Trim
                    Dim VNDocEntry As String = OneLine.GetValue(3).ToString.Trim
                    Dim vFile As String = OneLine.GetValue(0).ToString.Trim
                    Dim VNdOCtYPE As String = OneLine.GetValue(2).ToString.Trim

                    ' A row counts as present only when DocEntry and ObjType both match and the
                    ' format's import-from-file user field holds the logged file name. Values are
                    ' compared as text through CAST, and each value is passed through
                    ' Objets.StrClean.
                    rs = oconnection.Execute("SELECT 1 FROM O" & VNTable & " WHERE CAST(""DocEntry"" as NVARCHAR(100))='" & Objets.StrClean(VNDocEntry, False) & "' and CAST(""ObjType"" as NVARCHAR(100))='" & Objets.StrClean(VNdOCtYPE, False) & "' and ""U_" & fromat.LA_ZU_IMPORT_FROM_FILE & """= '" & Objets.StrClean(vFile, False) & "'")

                    If rs.EOF Then
                        lst += "O" + VNTable + ".DocEntry = " + VNDocEntry + " (" + IXVINOR_SBOClass.SBOTools.GetObjectTypeList.Item(VNdOCtYPE) + ") : " + vFile + vbCrLf
                        If Not hash.ContainsKey(vFile) Then
                            ' Each distinct missing file gets the next index, so the attachment
                            ' array below holds every file once even if several of its documents
                            ' are missing.
                            hash.Add(vFile, hash.Count)
                        End If
                    End If
                    OneLine = Nothing
                End If
            Next
            If lst <> "" Then
                Dim Fichiers(hash.Count) As String
                For Each f As String In hash.Keys
                    ' Attachments point to the Imported subfolder of the save directory, where
                    ' processed files are expected to sit.
                    Fichiers(hash.Item(f)) = Import_Dir_Save_ImportFile & "\Imported\" & f
                Next
                SendSysErr("[" & Import_Name & "] Imports effectués mais documents introuvables dans SAP B1.", "Les fichiers suivants n'ont pas été correctement enregistrés dans SAP, malgré un import en succés : " & vbCrLf & lst, Fichiers)
                ' The log is archived only when something was missing, and deleted otherwise, so
                ' the next check starts from a fresh log.
                IO.File.Move(ImportLogFile, SaveImportLogFile)
            Else
                IO.File.Delete(ImportLogFile)
            End If
        End If
        ' Recorded even when no log file existed, which moves the daily schedule forward.
        Objets.GlobalSaveSetting("B1-EDI", "ConfigCon", "LastCheckImport", Now, Nothing)
    End Sub
    ''' <summary>
    ''' Returns the routing for a base document (base type, target type, report) or Nothing when the
    ''' type does not match or no source document is found. For every action except NewDoc, it also
    ''' loads oDocSource. When oDocDest is passed as anything other than Nothing, it is replaced
    ''' with an empty business object of the target type, or a draft of it.
    ''' </summary>
    Private Function GetParams(ByVal BaseDocNum As String, ByVal BaseDocType As String, ByRef ocomp As SAPbobsCOM.Company, ByRef oDocSource As Object, ByRef pFileType As clsFileFormatType, Optional ByRef oDocDest As Object = Nothing, Optional ByVal pCloturedDocs As Boolean = False) As CorrespondanceDoc
        Dim ors, oRecSrc As SAPbobsCOM.Recordset
        ors = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecSrc = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)



        Dim oCorr As New CorrespondanceDoc
        oCorr.BaseDocType = Me.Import_SapBased_DocType
        ' Only files whose base type equals the configured main base type are handled;
        ' alternatives are tried only later, inside the search loop.
        If oCorr.BaseDocType <> BaseDocType Then
            Return Nothing
        End If
        oCorr.RPTFile = Me.Import_SapGenere_RptFile
        oCorr.TargetDocType = Me.Import_SapGenere_DocType
        If Import_Action <> enTypeAction.NewDoc Then
            If BaseDocNum Is Nothing Then Return Nothing
            ' Single quotes are doubled because the document number is placed inside quoted SQL
            ' literals.
            Dim sBaseDocNum As String = BaseDocNum.Replace("'", "''")
            'Recherche du document source
            'Construction du nom de la table
            Dim odtTbl As clsDocTypeDefinition = CType(clsDocTypeDefinition.DocList(Import_SapBased_DocType), clsDocTypeDefinition)
            oDocSource = ocomp.GetBusinessObject(odtTbl.ObjType)
            'Recherche par numéro de commande
            If odtTbl.TypeCourt <> "FAP" Then
                ors.DoQuery("Select ""DocEntry"" from ""O" & odtTbl.TableName & """ where cast(""DocNum"" as varchar(20))='" & sBaseDocNum & "' and ""CANCELED""='N' " & IIf(pCloturedDocs, "", "and ""DocStatus""<>'C' "))
            Else
                ors.DoQuery("Select ""DocEntry"" from ""O" & odtTbl.TableName & """ where cast(""DocNum"" as varchar(20))='" & sBaseDocNum & "' and ""CANCELED""='N' " & IIf(pCloturedDocs, "", "and ""InvntSttus""<>'C' "))
            End If
            If Not ors.EoF Then
                'Check de protection pour les factures
                oRecSrc.DoQuery("Select 1 from ""O" & odtTbl.TableName & """ where ""DocEntry""='" & ors.Fields.Item(0).Value.ToString & "' and ""U_" & pFileType.LA_ZU_AEXPORTER & """='Y' and ""U_" & pFileType.LA_ZU_EXPORTER & """ ='O'")
                ' A TransformeDoc import is refused when the source was not both flagged for EDI
                ' export ('Y') and marked as exported ('O'); other actions carry on.
                If oRecSrc.EoF AndAlso Me.Import_Action = enTypeAction.TransformeDoc Then
                    Throw New Exception("Le document source n'a pas été exporté par EDI. Import du fichier impossible")
                End If
            End If

            Dim EssaiAlt As Integer = 0

            ' Tries alternatives in key order while nothing is found. Each query looks in the
            ' alternative's line table (TableName plus "1") for open, non-cancelled documents
            ' whose lines were copied from a main-type document with this DocNum. oCorr keeps the
            ' last alternative tried, which is the matching one when the loop ends on a row.
            While ors.EoF And EssaiAlt < Import_AlternativeSapBase_Count
                oCorr.BaseDocType = Me.Import_AlternativeSapBase_DocType(EssaiAlt)
                oCorr.RPTFile = Me.Import_AlternativeSap_RptFile(EssaiAlt)
                oCorr.TargetDocType = Me.Import_AlternativeSapGenere_DocType(EssaiAlt)
                Dim odtTblAlt As clsDocTypeDefinition = CType(clsDocTypeDefinition.DocList(Me.Import_AlternativeSapBase_DocType(EssaiAlt)), clsDocTypeDefinition)
                If odtTblAlt.TypeCourt = "FAP" Then
                    ' For "FAP" alternatives the query also requires isIns='Y' and uses InvntSttus
                    ' for the open test.
                    ors.DoQuery("Select T1.""DocEntry"" from """ & odtTblAlt.TableName & "1"" T0 inner join ""O" & odtTblAlt.TableName & """ T1 on T0.""DocEntry""=T1.""DocEntry"" where T0.""BaseType""=" & odtTbl.ObjType & " and T0.""BaseEntry"" in (Select ""DocEntry"" from ""O" & odtTbl.TableName & """ where cast(""DocNum"" as varchar(20))='" & sBaseDocNum & "') and T1.""CANCELED""='N' " & IIf(pCloturedDocs, "", "and T1.""InvntSttus""<>'C' ") & "and T1.""isIns""='Y' ")
                Else
                    ors.DoQuery("Select T1.""DocEntry"" from """ & odtTblAlt.TableName & "1"" T0 inner join ""O" & odtTblAlt.TableName & """ T1 on T0.""DocEntry""=T1.""DocEntry"" where T0.""BaseType""=" & odtTbl.ObjType & " and T0.""BaseEntry"" in (Select ""DocEntry"" from ""O" & odtTbl.TableName & """ where cast(""DocNum"" as varchar(20))='" & sBaseDocNum & "') and T1.""CANCELED""='N' " & IIf(pCloturedDocs, "", "and T1.""DocStatus""<>'C' "))
                End If
                oDocSource = ocomp.GetBusinessObject(odtTblAlt.ObjType)

                EssaiAlt += 1
            End While

            ' Stock transfers ("TS" and "DTS") are not Documents objects. A direct GetByKey is
            ' attempted first, and if it fails or throws, the recordset is attached to the
            ' object's browser and the first row is taken.
            If oCorr.BaseDocType = "TS" Or oCorr.BaseDocType = "DTS" Then
                Try
                    Dim tmpDoc As SAPbobsCOM.StockTransfer
                    tmpDoc = oDocSource
                    If tmpDoc.GetByKey(ors.Fields.Item(0).Value) Then
                        GoTo StockTransferOK
                    End If
                Catch ex As Exception
                End Try

                CType(oDocSource, SAPbobsCOM.StockTransfer).Browser.Recordset = ors
                If CType(oDocSource, SAPbobsCOM.StockTransfer).Browser.EoF Then Return Nothing
                CType(oDocSource, SAPbobsCOM.StockTransfer).Browser.MoveFirst()
StockTransferOK:
            ElseIf CType(oDocSource, SAPbobsCOM.Documents).GetByKey(ors.Fields.Item(0).Value) = False Then
                Return Nothing
            End If

        End If

        ' Draft mode creates an oDrafts object and sets DocObjectCodeEx to the target object type
        ' so the draft becomes that document type. Otherwise the target object type is
        ' instantiated directly.
        If Not oDocDest Is Nothing Then
            Dim odtt As clsDocTypeDefinition = CType(clsDocTypeDefinition.DocList(oCorr.TargetDocType), clsDocTypeDefinition)
            If Import_SapGenere_Draft Then
                oDocDest = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts)
                CType(oDocDest, SAPbobsCOM.Documents).DocObjectCodeEx = odtt.ObjType
            Else
                oDocDest = ocomp.GetBusinessObject(odtt.ObjType)
            End If
        End If
        Return oCorr
    End Function
    ''' <summary>
    ''' Takes a file for processing. modB1EDI.GetAFileFromLocal places it in the Current subfolder,
    ''' then the original in the save directory is renamed to name_ticks.tmp and that new name is
    ''' returned. The suffix hides the file from GetFiles for an hour; Nothing is returned if either
    ''' step fails.
    ''' </summary>
    Private Function GetFile(ByVal FileName As String) As String
        Dim sNewFileName As String

        sNewFileName = modB1EDI.GetAFileFromLocal(Import_Dir_Save_ImportFile, Import_Dir_Save_ImportFile & "\Current\", FileName)
        If Not sNewFileName Is Nothing Then
            Try
                sNewFileName = FileName & "_" & (Now.Ticks.ToString) & ".tmp"
                System.IO.File.Move(Import_Dir_Save_ImportFile & "\" & FileName, Import_Dir_Save_ImportFile & "\" & sNewFileName)
                Return sNewFileName
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function
    Private Sub DropFile(ByVal FileName As String)
        modB1EDI.RemoveAFileOnLocal(Import_Dir_Save_ImportFile, FileName)
    End Sub

    Private Function GetFiles() As Collection
        ' Files waiting in the loop's ForRetry folder are first brought back into the save
        ' directory and removed from ForRetry, so they are listed again below.
        If Boucle_ErrDir <> "" Then
            Dim fForBounce As Collection = modB1EDI.GetFilesFromLocal(Boucle_ErrDir & "\ForRetry")
            Dim bouncedfile As String
            For Each bouncedfile In fForBounce
                'On remet le fichier à analyser
                modB1EDI.GetAFileFromLocal((Boucle_ErrDir & "\ForRetry"), Import_Dir_Save_ImportFile, bouncedfile)
                'On supprime l'erreur dans la boucle
                modB1EDI.RemoveAFileOnLocal(Boucle_ErrDir & "\ForRetry", bouncedfile)
            Next
        End If
        Dim f As Collection = modB1EDI.GetFilesFromLocal(Import_Dir_Save_ImportFile)
        Dim s As String
        Dim fCollect As New Collection
        Dim dtstring As String
        Dim lTicks As Long
        For Each s In f
            ' A .tmp file is read back as name_ticks.tmp. For example, "CMD.txt_<ticks>.tmp" gives
            ' the ticks between the last "_" and the last ".", and is renamed back to "CMD.txt"
            ' once those ticks are more than one hour old. Newer .tmp files, or names without
            ' numeric ticks, are left out as still in progress.
            If s.EndsWith(".tmp") Then
                dtstring = s.Substring(s.LastIndexOf("_") + 1)
                dtstring = dtstring.Substring(0, dtstring.LastIndexOf("."))
                ' Now and New Date(ticks) both use local time, matching the Now.Ticks written by
                ' GetFile.
                If Long.TryParse(dtstring, lTicks) AndAlso Now > New Date(lTicks).AddHours(1) Then
                    Try
                        Dim sTmpFileName As String = s.Substring(0, s.LastIndexOf("_"))
                        ' If the rename fails, for example because a file with the original name
                        ' already exists, the file is silently skipped for this run.
                        System.IO.File.Move(Import_Dir_Save_ImportFile & "\" & s, Import_Dir_Save_ImportFile & "\" & sTmpFileName)
                        fCollect.Add(sTmpFileName)
                    Catch ex As Exception

                    End Try
                End If

            Else
                fCollect.Add(s)
            End If
        Next
        Return fCollect

    End Function
    Private Function GetFilesFromSource(ByVal sourceDir As String) As Collection
        Return modB1EDI.GetFilesFromLocal(sourceDir)
    End Function
    Private Function GetFileFromSource(ByVal sourceDir As String, ByVal FileName As String) As String
        ' Copies or moves a file from an external source folder into the save directory, where
        ' GetFiles will list it.
        Return modB1EDI.GetAFileFromLocal(sourceDir, Import_Dir_Save_ImportFile & "\", FileName)
    End Function

    Private Sub SendSysErr(ByVal psubject As String, ByVal pbody As String, Optional ByVal pattach() As String = Nothing)
        ' The mail is sent only when system error mailing is enabled, to the system address with
        ' its copy list, logged as a Warning; the SBO and provider variants below follow the same
        ' pattern with their own settings.
        If Error_Sys_Send() Then modB1EDI.SendErrMail(Error_Sys_Adr, psubject, pbody, pattach, Error_Sys_Copie, EventLogEntryType.Warning)

    End Sub
    Private Sub SendSBOErr(ByVal psubject As String, ByVal pbody As String, Optional ByVal pattach() As String = Nothing)
        If Error_SBO_Send() Then modB1EDI.SendErrMail(Error_SBO_Adr, psubject, pbody, pattach, Error_SBO_Copie, EventLogEntryType.Warning)

    End Sub
    Private Sub SendPrestErr(ByVal psubject As String, ByVal pbody As String, Optional ByVal pattach() As String = Nothing)
        If Error_Prestataire_Send() Then modB1EDI.SendErrMail(Error_Prestataire_Adr, psubject, pbody, pattach, Error_Prestataire_Copie, EventLogEntryType.Warning)

    End Sub
    ''' <summary>
    ''' Création de l'import dans la table paramétration
    ''' </summary>
    ''' <returns>Succés</returns>
    ''' <remarks>À chaque import importé dans le addon, la table doit être modifiée en conséquence</remarks>
    Public Function Install() As Boolean
        Try
            Dim ocomp As SAPbobsCOM.Company
            ' Unlike the other connections, this one passes the EDI file type to GetConnection.
            ocomp = GetConnection(Sap_DB, Sap_Log, Sap_Pass, Import_Input_EdiFileType, False)
            Dim ors As SAPbobsCOM.Recordset
            ors = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Deleting the row by name first makes a repeated Install replace the row instead of
            ' duplicating it.
            ors.DoQuery("Delete from ""@IXVINOR_EDI_PARAMS"" where ""U_Name""='" & Objets.StrClean(Import_Name, False) & "'")
            ' The new Code and Name are the highest existing numeric Code plus one, or '0' when
            ' the table is empty; for example, existing codes 0, 1 and 2 give 3. U_Type 'I' marks
            ' an import row, and U_SQLComp is left empty.
            ors.DoQuery("Insert into ""@IXVINOR_EDI_PARAMS"" (""Code"", ""Name"", ""U_Name"", ""U_Type"", ""U_ObjType"", ""U_FileType"", ""U_SQLComp"", ""U_ErrDir"") " & _
                    " Select cast(coalesce(max(cast(""Code"" as integer)+1),'0')  as varchar(8)), cast(coalesce(max(cast(""Code"" as integer)+1),'0')  as varchar(8)), '" & Objets.StrClean(Import_Name, False) & "', 'I','" & Objets.StrClean(Import_Input_EdiDocType, False) & "','" & Objets.StrClean(Import_Input_EdiFileType, False) & "', '', '" & Objets.StrClean(Boucle_ErrDir, False) & "' from ""@IXVINOR_EDI_PARAMS"" ")

            Return True
        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = ex.Source
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Suppression de l'import dans la table de paramétration du addon
    ''' </summary>
    Public Function UnInstall() As Boolean
        ' Removes this import's parameter row by name. A failure returns False without setting the
        ' LastError fields, unlike Install.
        Try
            Dim ocomp As SAPbobsCOM.Company
            ocomp = GetConnection(Sap_DB, Sap_Log, Sap_Pass, Nothing, False)
            Dim ors As SAPbobsCOM.Recordset
            ors = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ors.DoQuery("Delete from ""@IXVINOR_EDI_PARAMS"" where ""U_Name""='" & Objets.StrClean(Import_Name, False) & "'")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
