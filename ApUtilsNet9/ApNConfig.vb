Imports System.Xml

Imports ApFramework9

' ApNConfig Subclass of ApConfig used to handle application
' specific configuration options and external file management
' Should be instantiated once and only once at application start-up
' (after application framework is created).
' This class contains the public constants used to locate elements in the XML config file.
' It also provides public methods to get/set these elements
Public Class ApNConfig
    Inherits ApConfig    ' Required to use many ApFramework classes

    '' XML config file constants used to locate elements
    '' in the XML multi-level <ApNConfig><ApNConfigs> hierarchy
    Public Const XML_CONFIG As String = "ApNConfig.xml"
    ''' <summary>
    ''' Category under which ArcMap lists the export command, since its Category property
    ''' returns this value.
    ''' </summary>
    Public Const K_ApCatName As String = "ApUtilsNet"

    ' Constants used to locate function elements
    ' in the XML multi-level <ApFunctions><ApFunctionConfigs><ApFunctionConfig> hierarchy
    Public Const K_AppS As String = "APPS"
    Public Const K_AppT As String = "APPT"


    Public Const K_FunctionS As String = "FunctionS"
    Public Const K_FunctionDatasetS As String = "FDS"


    Public Const K_ExcelFileLocation As String = "EXCELFILELOCATION"
    Public Const K_ExcelWorksheet As String = "EXCELWORKSHEET"
    Public Const K_ExportFieldName As String = "EXPORTFIELDNAME"

    Public Const K_KeyField As String = "KEYFIELD"
    Public Const K_FldIndex As String = "FLDINDEX"
    ''' <summary>
    ''' Key also used literally in the default layer's AdditionalParams as "RECINDEX=1" when no
    ''' configuration entry exists.
    ''' </summary>
    Public Const K_RecIndex As String = "RECINDEX"

    Public Const K_ExcelVisible As String = "EXCELVISIBLE"
    Public Const K_Row As String = "ROW"
    Public Const K_Col As String = "COL"
    Public Const K_Format As String = "FORMAT"
    Public Const K_FldAsRow As String = "FLDASROW"
    Public Const K_DoSaveAs As String = "DOSAVEAS"

    Public Const K_Code2Run As String = "CODE2RUN"

    Public Const K_MDBPath As String = "MDBPATH"

    Public Const K_LyrName As String = "LAYERNAME"
    Public Const K_RecCnt As String = "RECCNT"

    Public Const K_SavedFile As String = "SAVEDFILE"

    Public Const K_MXDPath As String = "MXDPATH"


    ' Constants used to locate function elements
    ' in the XML multi-level <ApFunctions><ApFunctionConfigs><ApFunctionConfig> hierarchy
    Public Const FUN_ExportToExcel As String = "ExportToExcel"


    ''' <summary>
    ''' Holds the same string as K_ApFunctionConfig, so either constant locates the same
    ''' element.
    ''' </summary>
    Public Const FUN_FunctionConfig As String = "ApFunctionConfig"


    ' Constants used to locate the CreateUniqueIDTbl elements
    ' in the XML multi-level <CreateUniqueIDTbl> hierarchy
    Public Const FUN_CreateUniqueIDTable As String = "CreateUniqueIDTable"

    '' Additional constants used to locate elements
    '' in the XML single level elements but useful in searches
    Public Const K_ApFunctionConfigs As String = "ApFunctionConfigs"
    Public Const K_ApFunctionConfig As String = "ApFunctionConfig"
    Public Const K_ApFunctionDatasets As String = "ApFunctionDatasets"
    Public Const K_ApFunctionDataset As String = "ApFunctionDataset"

    Public Const K_ActiveNode As String = "ActiveNode"

    ' Used in XPath search strings
    Public Shared K_AttrStart As String = "[@"
    Public Shared K_AttrEnd As String = "']"

    ''' <summary>
    ''' The base class is always given XML_CONFIG as the file name, so every instance reads the
    ''' same configuration file.
    ''' </summary>
    Sub New(Optional ByVal App As ESRI.ArcGIS.Framework.IApplication = Nothing, _
        Optional ByVal bCreateLog As Boolean = True, _
        Optional ByVal LogFileHd As String = "ApN")

        MyBase.New(App, XML_CONFIG, bCreateLog, LogFileHd, "")
        ' m_App is replaced only when an application is passed; otherwise it keeps whatever
        ' the base constructor left in it.
        If Not App Is Nothing Then
            m_App = App
        End If

    End Sub

End Class   ' Class ApNConfig
