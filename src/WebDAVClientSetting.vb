<Serializable(), System.Xml.Serialization.XmlRoot()> _
Public Class WebDAVClientSetting
#Region "オンメモリ"
   ''' <summary>
   ''' In memory only: XmlIgnore keeps the master password out of the saved XML.
   ''' </summary>
   <System.Xml.Serialization.XmlIgnore()> _
   Public MasterPassword As String
   Public Enum GroupType
      None = 0
      Name = 1
      Type = 2
      Size = 3
   End Enum
#End Region
#Region "アクセサ"
   ''' <summary>
   ''' Read-only. The list is created in the constructor and never replaced, so callers edit it
   ''' in place.
   ''' </summary>
   Public ReadOnly Property ConnectionSettings() As List(Of Rei.Fs.ConnectionSettingBase)
      Get
         Return pConnectionSettingList
      End Get
   End Property
#End Region

#Region "パブリック"
   Public ShowLogWindow As Boolean
   Public ShowStatusBar As Boolean
   Public ColumnIndexs() As Integer
   Public ColumnWidth() As Integer
   Public AutoColumnWidth As Boolean
   Public Group As GroupType
   Public SortString As String
   Public VersionCheckEnabled As Boolean
   Public EnableFileLogging As Boolean
   <System.Xml.Serialization.XmlIgnore()> _
   Public UnsupportedConections As List(Of System.Xml.XmlElement)
   Public BackgroundImagePath As String
   Public LastConnectionSetting As String
   Public MaxFaviconSize As Integer
   Public ServerIP As String
   Public ServerPort As Integer
   Public AutoEnableDAVServer As Boolean
   Public AutoMoundDriveLetter As String
   Public AutoMoundWebFolder As Boolean

   ''' <summary>
   ''' XmlAnyElement catches unknown elements when the XML is read and writes them back on save.
   ''' Elements named EncryptedData are caught separately below.
   ''' </summary>
   <System.NonSerialized(), System.Xml.Serialization.XmlAnyElement()> _
   Public OtherElements() As System.Xml.XmlElement
   <System.NonSerialized(), System.Xml.Serialization.XmlAnyElement("EncryptedData")> _
   Public EncryptedElements() As System.Xml.XmlElement

   ''' <summary>
   ''' Defaults for a new setting. Arrays start empty rather than Nothing.
   ''' </summary>
   Public Sub New()
      ColumnIndexs = New Integer() {}
      ColumnWidth = New Integer() {}
      pConnectionSettingList = New List(Of Rei.Fs.ConnectionSettingBase)
      ShowLogWindow = False
      ShowStatusBar = False
      SortString = ""
      EnableFileLogging = False
      BackgroundImagePath = ""
      AutoColumnWidth = True
      Group = GroupType.None
      LastConnectionSetting = ""
      MaxFaviconSize = 1024 * 1024
      VersionCheckEnabled = True
      ServerIP = "127.0.0.1"
      ServerPort = 12346
      AutoEnableDAVServer = False
      AutoMoundDriveLetter = ""
      AutoMoundWebFolder = False
   End Sub
#End Region

#Region "プライベート"
   Private pConnectionSettingList As List(Of Rei.Fs.ConnectionSettingBase)
#End Region

End Class
