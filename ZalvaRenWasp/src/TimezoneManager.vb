Imports System.IO
Imports System.Xml
Imports System.Xml.XPath

''' <summary>
''' Handles Mappings between CLDR with Windows Timezones
''' </summary>
Public Class TimezoneManager
    Public Const MAPFILENAME As String = "Timezone\WindowsZones.xml"

    Private mMap As Dictionary(Of String, String)

    ''' <summary>
    ''' Instantiates an Instance of a TimezoneManager
    ''' </summary>
    Public Sub New()
        'Load Mapping from Linked XML File
        LoadMappings()
    End Sub

    ''' <summary>
    ''' Loads the Mapping from Linked XML File
    ''' </summary>
    Private Sub LoadMappings()
        ' Resolved under the bin directory; OpenText throws if the file is missing, failing
        ' construction.
        Dim mMapFile As New FileInfo(Path.Combine(Globals.WebApp.BinDirectory, MAPFILENAME))
        mMap = New Dictionary(Of String, String)
        Using mMapFileReader As StreamReader = mMapFile.OpenText
            'Load from the Windows XML File
            Dim mXmlReaderSettings As New Xml.XmlReaderSettings
            mXmlReaderSettings.XmlResolver = Nothing
            ' The DTD is parsed, but with no resolver no external DTD or entity is fetched.
            mXmlReaderSettings.DtdProcessing = DtdProcessing.Parse
            Using mXmlReader As Xml.XmlReader = Xml.XmlReader.Create(mMapFileReader, mXmlReaderSettings)
                Dim mXPathDocument As New XPathDocument(mXmlReader)
                Dim mXPathNodeIterator As XPathNodeIterator = mXPathDocument.CreateNavigator.Select("/supplementalData/windowsZones/mapTimezones/mapZone")
                Do While mXPathNodeIterator.MoveNext
                    Dim mXPathNavigator As XPathNavigator = mXPathNodeIterator.Current
                    If mXPathNavigator IsNot Nothing Then
                        'Read Attributes from Node
                        Dim mCldrZone() As String = mXPathNavigator.GetAttribute("type", "").Split(" "c)
                        Dim mWinZone As String = mXPathNavigator.GetAttribute("other", "")
                        'Add Mapping to the Dictionary
                        For Each tCldrZone As String In mCldrZone
                            tCldrZone = tCldrZone.ToUpper
                            ' Keys are uppercase for case-insensitive lookup; a zone listed twice
                            ' keeps its first mapping.
                            If Not mMap.ContainsKey(tCldrZone) Then
                                mMap.Add(tCldrZone, mWinZone)
                            End If
                        Next
                    End If
                Loop
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Get the Windows TimeZone based on the Supplied Unix Timezone
    ''' </summary>
    Public Function GetWindowsTimezone(ByVal rOlsonTimezoneName As String) As TimeZoneInfo
        ' Uppercased to match the stored keys; a Nothing name throws here.
        rOlsonTimezoneName = rOlsonTimezoneName.ToUpper
        If Not mMap.ContainsKey(rOlsonTimezoneName) Then
            Return Nothing
        Else
            ' Throws if the mapped Windows zone is not installed on this machine.
            Return TimeZoneInfo.FindSystemTimeZoneById(mMap(rOlsonTimezoneName))
        End If

    End Function
End Class
