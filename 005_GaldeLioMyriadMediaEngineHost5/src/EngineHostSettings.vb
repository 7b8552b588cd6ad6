' Keeps the host's per-profile settings, an identity GUID and a logging level, and stores them as
' XML in a file under the profile's local files directory. LoadProfile must run first, because
' setting ProfileName is what computes the file path that SaveProfile needs. Loading uses the
' file's values when the file parses, and otherwise falls back to a new GUID and Critical logging.
' Saving reads the existing file again so that elements it does not manage are kept, and it
' rebuilds only the logging element. ProfileName and LoggingLevel raise PropertyChanged when their
' values change.
Option Strict On
Option Infer On

Imports System.ComponentModel
Imports System.IO
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports System.Xml.Linq

Public Class EngineHostSettings
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _ProfileName As String
    Public Function LoadProfile(ByVal profileName As String) As Boolean
        Me.ProfileName = profileName
        ' A missing or unparseable file leaves document as Nothing, so control falls through to
        ' the defaults below instead of failing.
        If File.Exists(_SettingsFilename) Then
            Dim document As XDocument = Nothing
            Try
                ' Sharing ReadWrite and Delete lets the read succeed while another process has the
                ' file open for writing.
                Using fs As FileStream = File.Open(_SettingsFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    document = XDocument.Load(fs)
                End Using
            Catch ex As Exception
            End Try
            If document IsNot Nothing Then
                ' Pull configuration from existing file
                Dim guidText = XmlFn.ReadSettingFromXml(document, "./guid", "")
                If guidText > "" Then
                    ' Have  a serialized guid
                    Me.Guid = If(System.Guid.TryParse(guidText, Me.Guid), Me.Guid, System.Guid.NewGuid)
                Else
                    ' Must have a new installation.  Create a new GUID.  
                    Me.Guid = System.Guid.NewGuid()
                End If
                Me.LoggingLevel = XmlFn.ReadSettingFromXml(Of LoggingLevelEnum)(document, "./logging/level", LoggingLevelEnum.Critical)
                Return True
            End If
        End If

        ' Pull configuration from known directories
        ' -----------------------------------------

        ' Must have a new installation.  Create a new GUID.  
        Me.Guid = System.Guid.NewGuid()
        Me.LoggingLevel = LoggingLevelEnum.Critical
        Return True
    End Function

    Private _SettingsFilename As String = ""

    Public Function SaveProfile() As Boolean
        ' The filename stays empty until LoadProfile sets ProfileName, so saving before loading
        ' returns False.
        If _SettingsFilename = "" Then Return False

        ' Load the existing document
        Dim doc As XDocument = Nothing
        ' An unreadable file is treated like an absent one, so a new document is built in its
        ' place.
        If File.Exists(_SettingsFilename) Then
            Try
                Using fs As FileStream = File.Open(_SettingsFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    doc = XDocument.Load(fs)
                End Using
            Catch ex As Exception

            End Try
        End If

        If doc Is Nothing Then
            ' No file exists yet, so create a new document
            doc = New XDocument()
            Dim rootElement As New XElement(XName.Get("engineHostSettings"))
            Dim guidElement As New XElement(XName.Get("guid"))
            ' The GUID is written only when the document is first created; an existing file keeps
            ' its stored guid element.
            guidElement.Add(Me.Guid)
            rootElement.Add(guidElement)
            doc.Add(rootElement)
        End If


        Dim engineHost = doc.Root
        Dim loggingElement = XmlFn.GetOrCreateElement(engineHost, XName.Get("logging"))
        ' Clearing the element first ensures that exactly one level child exists after each save.
        loggingElement.RemoveAll()
        loggingElement.Add(XmlFn.ToXElement(LoggingLevel, XName.Get("level")))

        Try
            ' Saves the root element. A write failure is reported and turns into a False result,
            ' not an exception.
            engineHost.Save(_SettingsFilename)
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError(String.Format("saving the Engine Host settings to '{0}'", _SettingsFilename), ex, False)
            Return False
        End Try
    End Function

    Public Property ProfileName As String
        Get
            Return _ProfileName
        End Get

        Private Set(value As String)
            ' The Nothing check lets the first assignment through, and the settings path is
            ' recomputed only when the name actually changes.
            If _ProfileName Is Nothing OrElse Not _ProfileName.Equals(value) Then
                _ProfileName = value
                Me.NotifyPropertyChanged("ProfileName")
                _SettingsFilename = GetMyriadLocalFilesDirectory(_ProfileName) + "\MediaEngineHostSettings.xml"
            End If
        End Set
    End Property
    Private _Guid As Guid
    Public Property Guid As Guid
        Get
            Return _Guid
        End Get
        Set(value As Guid)
            _Guid = value
        End Set

    End Property

    Private _LoggingLevel As LoggingLevelEnum = LoggingLevelEnum.Critical
    Public Property LoggingLevel As LoggingLevelEnum
        Get
            Return _LoggingLevel
        End Get

        Set(value As LoggingLevelEnum)
            If Not _LoggingLevel.Equals(value) Then
                _LoggingLevel = value
                Me.NotifyPropertyChanged("LoggingLevel")
            End If
        End Set
    End Property

End Class
