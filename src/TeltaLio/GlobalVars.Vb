Imports System
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Timers
Imports System.Xml
Imports System.Data
Imports System.Net

Namespace TeltaLio
Public Class GlobalVars
    Implements IDisposable
    Public Preferences As PreferenceClass
#Region " Constructor and destructor "

    Public Sub New()
        AssignPaths()
        EmailSupported = PPcVsCe_Stuff.EmailAvailable()
    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Me.disposedValue = False AndAlso Not (Me.Preferences Is Nothing) Then
            ' Only save the prefs object if we're beeing terminated "normally" on purpose.
            ' otherwise, StartServer would terminate this object, therefore terminating the prefs object
            ' telling it to save itself, when what we really want to do is start the server.
            Preferences.Save()
        End If
        Me.disposedValue = True
        ' dispose of your unmanaged and shared resources
        ' Objects will need to implement their own Dispose methods, and then in this sub
        ' dispose of any unmanaged resources they had by tell those objects to 
        ' dispose themselves.
    End Sub


    Public Function GetEnumValues(ByVal enumType As Type) As [Enum]()
        If enumType.IsEnum = True Then	' Check whether enumType is a System.Enum type
            Dim Fields() As FieldInfo = enumType.GetFields( _
                BindingFlags.Static Or BindingFlags.Public)
            Dim EnumValues(Fields.Length - 1) As [Enum]
            Dim i As Integer
            For i = 0 To Fields.Length - 1
                EnumValues(i) = CType(Fields(i).GetValue(System.DBNull.Value), _
                    [Enum])	' Cast the Object value to [Enum]
            Next
            Return EnumValues
        Else
            Throw New Exception("enumType parameter is not an system.Enum.")
        End If
    End Function

    Public Function GetEnumDescription(ByVal EnumConstant As [Enum]) As [String]
        Dim fi As FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Return fi.Name
    End Function
#End Region


#Region "Enums"
    Public Enum BeepType
        ScanAccepted
        ScanRejected
        AssetSaved
        AssetNotSaved
        MsgBoxActive
    End Enum

    Public Enum ExitSource
        CancelButton
        CloseBox
        LowPower
    End Enum
    Public Enum EntryToRequire
        Any = 0
        Empty = 1
        [Partial] = 2
        Full = 4
        InPup = 8
    End Enum

    Public CatCodeWidth As Integer = 2
    Public CatNumWidth As Integer = 4
    Public InitialsWidth As Integer = 3
    Public Enum TagOrTakeType
        Tag
        Take
        Service
        Unknown = 9
    End Enum

    Public Enum CustomPopupType
        None
        Original
        V2
    End Enum

    ''' <summary>
    ''' Message numbers that bsMsgBox shows with its text, for the messages that are named rather
    ''' than numbered at the call.
    ''' </summary>
    Public Enum msgNum
        UnableToInitReaderSettings = 1101
        ApplicationCardMountedAsSD = 1102
        ProgramAlreadyRunning = 1103
        UnableToCreateFolder = 1104
        UnableToCreateFile = 1105
    End Enum
    Public Enum MsgBoxID
        muInitialisingFileContainsNoWorkOrders = 1201
        muCatchAny = 1202
        muProblemInitialisingServiceOrderFile = 1203
    End Enum
    Public Enum MsgBoxEnum
        ProblemLoadingWorkOrderAlreadySent = 1301
        ProblemSavingWorkOrderAlreadySent = 1302
    End Enum

#End Region ' Enums

#Region " Globals "

#Region " File and Path definitions "
    Public Function AssignPaths() As Boolean
        Dim Directory As String = Nothing
        CardPath = DataPath
        Try

            ' Try the data path first.
            If System.IO.Directory.Exists("\Application\DraraDor\Data") Then
                Directory = DataPath
                ' Second option uses the DraraDor subfolder of the \Storage Card folder instead of the root.
            ElseIf System.IO.Directory.Exists("\Storage Card\DraraDor") Then
                Directory = "\Storage Card\DraraDor\"
            ElseIf System.IO.Directory.Exists("\Application\DraraDor") Then
                Directory = "\Application\DraraDor\"
                ' if there is a storage card but no drarador folder, create one on the storage card.
            ElseIf System.IO.Directory.Exists("\Storage Card") Then
                Directory = "\Storage Card\DraraDor\"
                System.IO.Directory.CreateDirectory("\Storage Card\DraraDor")
            End If
            ' now try for a storage card
            If Directory Is Nothing Then
                Dim Drives() As DriveInfo = DriveInfo.GetDrives
                ' First, try for any external storage card with a drarador file on it.
                For Each di As DriveInfo In Drives
                    If di.IsStorageCard AndAlso di.Folder.Name.ToLower <> "platform" Then
                        Dim s As String = di.Folder.FullName & "\barsan"
                        If System.IO.File.Exists(s) = True Then
                            ' Note, in this section, the "fullname" contains the path all the way to the root
                            ' as in \storage card\  or \sdcard2\
                            ' In the next section, "Name" is sufficient but "fullname" would still work.
                            Directory = di.Folder.FullName & "\DraraDor\"
                            Exit For
                        End If
                    End If
                Next
                ' Second, try for storage card with the most free space
                ' only if an external storage card was not already found.
                If Directory Is Nothing Then
                    Dim CurrentFree As Long = 10000000
                    For Each di As DriveInfo In Drives
                        If di.IsStorageCard AndAlso di.Folder.Name.ToLower <> "platform" Then
                            If di.IsStorageCard Then
                                If di.AvailableFreeSpace > CurrentFree Then
                                    CurrentFree = di.AvailableFreeSpace
                                    Directory = di.Folder.FullName & "\DraraDor\"
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            ' Fall back to a default folder.
            If Directory Is Nothing Then
                If System.IO.Directory.Exists("\application") Then
                    Directory = DataPath
                Else
                    Directory = "\DraraDor\"
                End If
            End If

        Catch ex As Exception

        End Try

        If Not Directory Is Nothing Then
            CardPath = Directory
        End If


        PhotoPath = CardPath & "Photos\"
        bsTransaXml = CardPath & "bsTransa.xml"
        bsTransaTmpXml = CardPath & "bsTransaTmp.xml"
        bsTransaCsv = CardPath & "bsTransa.txt"
        bsTransaBackupCsv = CardPath & "bsTransa_bak.txt"
        NewbsTransaCsv = CardPath & "NewbsTransa.txt"
        ReaderTagFieldsCsv = CardPath & "RdrTagFields.txt"
        ReaderTakeFieldsCsv = CardPath & "RdrTakFields.txt"
        ReaderSettingsCsv = CardPath & "RdrSettings.txt"
        bsCondCsv = CardPath & "bsCond.txt"
        bsStatCsv = CardPath & "bsStat.txt"
        bsOrgCsv = CardPath & "bsOrg.txt"
        bsHrulesPath = CardPath & "bsHrules.xml"
        NewbsHrulesPath = CardPath & "newbsHrules.xml"
        bsCatalogCsv = CardPath & "bscatlog.txt"
        bsLocCsv = CardPath & "bsLoc.txt"
        bsOwnerCsv = CardPath & "bsOwner.txt"
        bsLookupsCsv = CardPath & "bslookups.txt"
        bsLookupsV2 = CardPath & "bslookupsv2.txt"
        bsLookupsV2Info = CardPath & "bslookupsv2info.txt"
        bsLookupsPath = CardPath
        bsLookupsFile = New List(Of LookupListItem)
        NewReaderTagFieldsCsv = CardPath & "newRdrTagFields.txt"
        NewReaderTakeFieldsCsv = CardPath & "newRdrTakFields.txt"
        NewUploadInfoXml = CardPath & "newUploadInfo.xml"
        NewReaderSettingsCsv = CardPath & "newRdrSettings.txt"
        NewbsCondCsv = CardPath & "NewbsCond.txt"
        NewbsStatCsv = CardPath & "NewbsStat.txt"
        NewbsOrgCsv = CardPath & "newbsorg.txt"
        NewbsCatalogCsv = CardPath & "newbscatlog.txt"
        NewbsLocCsv = CardPath & "newbsloc.txt"
        NewbsOwnerCsv = CardPath & "newbsowner.txt"
        NewbsLookupsCsv = CardPath & "newbslookups.txt"
        NewbsLookupsV2 = CardPath & "newbslookupsv2.txt"
        NewbsLookupsV2Info = CardPath & "newbslookupsv2info.txt"
        NewbsLookupsFile = New List(Of LookupListItem)
        RdiFile = CardPath & "drarador"
        NewRdiFile = CardPath & "newdrarador"
        RdrIntro = CardPath & "rdrintro.xml"
        TmpFile = CardPath & "TmpFile.dat"
        Inifile = CardPath & "bsIni.txt"
        ColumnWidthFile = CardPath & "bsPopColWd.txt"
        bsWoXml = CardPath & "bswoxml.txt"
        bsWmXmlBak = CardPath & "bswoxmlbak.txt"
        NewbsWoXml = CardPath & "newbswoxml.txt"
        bsWmCsv = CardPath & "bsWm.txt"
        NewbsWmCsv = CardPath & "NewbsWm.txt"
        bsWdCsv = CardPath & "bsWd.txt"
        NewbsWdCsv = CardPath & "NewbsWd.txt"
        WoSentXml = CardPath & "bsWoSent.txt"
    End Function

#End Region ' File and Path definitions

#Region " Data Tables "
    Public dsMain As System.Data.DataSet
    Public bsTransa As DataTable
    Public bsTransaView As DataView
    Public bsReaderFields As DataTable
    Public bsReaderSettings As DataTable
    Public bsCond As DataTable
    Public bsCondView As DataView
    Public bsCondUserView As DataView
    Public bsStat As DataTable
    Public bsStatView As DataView
    Public bsStatUserView As DataView
    Public bsOrg As DataTable
    Public bsOrgView As DataView
    Public bsOrgUserView As DataView
    Public bsHrulesTable As DataTable
    Public bsHrulesView As DataView
    Public bsHrulesUserView As DataView
    Public bsCatalog As DataTable
    Public bsCatalogView As DataView
    Public bsCatalogUserView As DataView
    Public bsLoc As DataTable
    Public bsLocView As DataView
    Public bsLocUserView As DataView
    Public bsOwner As DataTable
    Public bsOwnerView As DataView
    Public bsOwnerUserView As DataView
    Public LuTableArr() As DataTable
    Public LuViewArr() As DataView
    Public LuUserViewArr() As DataView
    Public dtIni As DataTable
    Public bsWm As DataTable
    Public bsWmView As DataView
    Public bsWmUserView As DataView
    Public bsWd As DataTable
    Public bsWdView As DataView
    Public bsWdUserView As DataView
    Public bsWmCap As DataTable
    Public bsWdCap As DataTable
    Public dsWM As DataSet
    Public Const TagPromptsTableName As String = "tagprompts"
    Public Const TakePromptsTableName As String = "takeprompts"
    Public Const WdPromptsTableName As String = "wdprompts"
    Public Const WmPromptsTableName As String = "wmprompts"
#End Region ' Data Tables

#Region " Functions and Subroutines "
    Public RdrIntro As String
#End Region '

#Region " File and Path definitions "

    Public Const ApplicationPath As String = "\Application\"
    Public Const ProgramPath As String = "\Program Files\DraraDor\"
    Public Const DataPath As String = "\Application\DraraDor\Data\"
    Public CardPath As String
    Public PhotoPath As String
    Public bsTransaXml As String
    Public bsTransaTmpXml As String
    Public bsTransaCsv As String
    Public bsTransaBackupCsv As String
    Public NewbsTransaCsv As String
    Public ReaderTagFieldsCsv As String
    Public ReaderTakeFieldsCsv As String
    Public ReaderSettingsCsv As String
    Public bsCondCsv As String
    Public bsStatCsv As String
    Public bsOrgCsv As String
    Public bsHrulesPath As String
    Public NewbsHrulesPath As String
    Public bsCatalogCsv As String
    Public bsLocCsv As String
    Public bsOwnerCsv As String
    Public bsLookupsCsv As String
    Public bsLookupsV2 As String
    Public bsLookupsV2Info As String
    Public bsLookupsPath As String
    Public bsLookupsFile As List(Of LookupListItem)
    Public NewReaderTagFieldsCsv As String
    Public NewReaderTakeFieldsCsv As String
    Public NewUploadInfoXml As String
    Public NewReaderSettingsCsv As String
    Public NewbsCondCsv As String
    Public NewbsStatCsv As String
    Public NewbsOrgCsv As String
    Public NewbsCatalogCsv As String
    Public NewbsLocCsv As String
    Public NewbsOwnerCsv As String
    Public NewbsLookupsCsv As String
    Public NewbsLookupsV2 As String
    Public NewbsLookupsV2Info As String
    Public NewbsLookupsPath As String
    Public NewbsLookupsFile As List(Of LookupListItem)
    Public RdiExtension As String = "Rdi"
    Public RdiFile As String
    Public NewRdiFile As String
    Public TmpFile As String
    Public Inifile As String
    Public ColumnWidthFile As String
    Public FilesToRemove() As String = {"netcf.all.wce4.armv4.cab", "netcfcpy.cpy", "netcfreg.reg", "symbolmdk.cpy", "symbolmdk.reg"}
    Public bsWoXml As String
    Public bsWmXmlBak As String
    Public NewbsWoXml As String
    Public bsWmCsv As String
    Public NewbsWmCsv As String
    Public bsWdCsv As String
    Public NewbsWdCsv As String
    Public WoSentXml As String
    Public dtTagPrompts As DataTable
    Public dtTakePrompts As DataTable
    Public Const FastLookupFirstPCVer As String = "02.08.03.01"
    Public SharedWindowName As String = ""
    Public SharedWindowsRunning As Boolean = False
    Public ForceShutdown As Boolean = False
    Public fSplash As frmsplash
    Public Const ProductName As String = "Bar|Scan®"
    Public IniContents As String
    Public SimulatingScanner As Boolean = False
#End Region ' File and Path definitions

#Region " API Functions "
    Public Const METHOD_BUFFERED As Integer = 0
    Public Const FILE_ANY_ACCESS As Integer = 0
    Public Const FILE_DEVICE_HAL As Integer = &H101
    Public Const ERROR_NOT_SUPPORTED As Integer = 50
    Public Const ERROR_INSUFFICIENT_BUFFER As Integer = 122
    Public Const IOCTL_HAL_GET_DEVICEID As Integer = ((FILE_DEVICE_HAL) * (2 ^ 16)) Or ((FILE_ANY_ACCESS) * (2 ^ 14)) Or ((21) * (2 ^ 2)) Or (METHOD_BUFFERED)
    Public DeviceID As String
    Public DeviceIDUnknown As String = "Unknown"
#End Region ' API Functions

#Region " Global Variables "

    Public CurrentConfigName As String = ""
    Public dsMainTransaCurrentDataRow As Integer
    Public NumTagFields As Integer = 0	' # of tag fields in reader
    Public NumTakeFields As Integer = 0	' # of take fields in reader
    Public TagRotateBase As Integer = -1
    Public TakeRotateBase As Integer = -1
    Public DefaultTagTake As String = "TAG"
    Public AutoSave As Boolean = False
    Public Const DftServerIpPort As Integer = 10200
    Public Const EmptyIPAddressV4 As String = "0.0.0.0"
    Public Const DesktopIPAddress As String = "192.168.55.100"
    Public DraraDorServerIPAddress As String = DesktopIPAddress
    Public DraraDorServerIPPort As Integer = DftServerIpPort
    Public Authorized As Boolean = True
#End Region ' Global Variables

#Region " Shared Variables "
    Public LuName() As String
    Public LuCsvFile() As String
    Public LuField2Name() As String

    Public UseCustomPopups As CustomPopupType = CustomPopupType.None
    Public PcBuildDate As DateTime = Nothing
    Public PcBsVersion As String = ""
    Public fMainActive As Boolean = False
    Public fInputActive As Boolean = False
    Public fAboutActive As Boolean = False
    Public fSignatureActive As Boolean = False
    Public InputBoxActive As Boolean = False
    Public grdLookupActive As Boolean = False
#End Region ' Shared Variables

    Public Const AmDebugging As Boolean = False

    Public CustomIPAddress As String = DesktopIPAddress
    Public UseCustomIPAddress As Boolean = False
    Public LaunchCount As Integer = 0
    Public ServerIP As System.Net.IPAddress = Nothing
    Public Enum UIDInterpretAs
        AssetOnly
        AssetAndFields
    End Enum
    Public EmailSupported As Boolean = False
    Public UsbSupported As Boolean = False
    Public PopupMemoryLoad As Long = 0

    ' Tokens and Tagged fields
    Public tok_ReaderSettings As New Token("<!--readersettings-->", Token.TokenType.ReaderSettings)
    Public tok_RdiFile As New Token("<!--rdifile-->", Token.TokenType.RdiFile)
    Public tok_BsLookupsCsv As New Token("<!--bslookupscsv-->", Token.TokenType.BsLookupsCsv)
    Public tok_BsLookupsV2 As New Token("<!--bslookupsv2-->", Token.TokenType.bsLookupsV2)
    Public tok_BsCondCsv As New Token("<!--bscondcsv-->", Token.TokenType.BsCondCsv)
    Public tok_BsStatCsv As New Token("<!--bsstatcsv-->", Token.TokenType.BsStatCsv)
    Public tok_BsOrgCsv As New Token("<!--bsorgcsv-->", Token.TokenType.BsOrgCsv)
    Public tok_Hrules As New Token("<!--bshrules-->", Token.TokenType.bsHrules)
    Public tok_BsCatalogCsv As New Token("<!--bscatalogcsv-->", Token.TokenType.BsCatalogCsv)
    Public tok_BsLocCsv As New Token("<!--bsloccsv-->", Token.TokenType.BsLocCsv)
    Public tok_BsOwnerCsv As New Token("<!--bsownercsv-->", Token.TokenType.BsOwnerCsv)
    Public tok_BsReaderTagFieldsCsv As New Token("<!--readertagfields-->", Token.TokenType.ReaderTagFields)
    Public tok_BsReaderTakFieldsCsv As New Token("<!--readertakfields-->", Token.TokenType.ReaderTakFields)
    Public tok_InlineFile As New Token("<!--File:", Token.TokenType.InlineFile)
    Public tok_BsWoXml As New Token("<!--bswoxml-->", Token.TokenType.RdiFile)
    Public tok_StartPrefix As New Token("<!--", Token.TokenType.Substring)
    Public Enum TEI_DataIdentifiers
        CAG
        MFR
        SPL
        DUN
        EUC
        SER
        UCN
        SEQ
        PNO
        LOT
        LTN
        BII
        UID
        USN
        UST
        PNR
    End Enum
    Public Enum Format06_DataIdentifier
        DI_18S
        DI_25S
        DI_22S
        DI_I
        DI_17V
        DI_12V
        DI_3V
        DI_7L
        DI_18V
        DI_12S
        DI_N
        DI_7Q
        DI_V
        DI_2R
        DI_12Q
        DI_5P
        DI_S
        DI_1T
        DI_1P
        DI_30P
    End Enum
#Region "All WO stuff"
    Public fWorkActive As Boolean = False
    Public WdReadOnlyFields As New ArrayList
    Public WmReadOnlyFields As New ArrayList
#End Region

    Public Enum TagTakeRowType
        TagFlags
        TagMaxLengths
        TagTypes
        TagCaptions
        TagDefaults
        TagDefaultSource
        TagEntryRequirement
        TagFldOrder
        TagRegex
        TagRdOnly
        TagSignature_Flag
        TagSignature
        TagSignature_MK
        TakeFlags
        TakeMaxLengths
        TakeTypes
        TakeCaptions
        TakeDefaults
        TakeDefaultSource
        TakeEntryRequirement
        TakeFldOrder
        TakeRegEx
        TakeRdOnly
        TakeSignature_Flag
        TakeSignature
        TakeSignature_MK
    End Enum
    Public Shared TagRowTypeCount As Integer = 13
    Public Shared TakeRowTypeCount As Integer = 13
    Public Shared TagTakRowTypeCombinedCount As Integer = 26
#End Region ' Globals

End Class

''' <summary>
''' Message numbers of the shared classes outside GlobalVars.
''' </summary>
Public Enum MsgRef
    CantSearch = 1401
End Enum

End Namespace
