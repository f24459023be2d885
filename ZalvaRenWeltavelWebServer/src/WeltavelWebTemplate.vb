Public Class WeltavelWebTemplate

    ''' <summary>
    ''' File names must start with this prefix. The constructor relies on its length of 9
    ''' characters.
    ''' </summary>
    Public Const TEMPLATE_PREFIX As String = "TEMPLATE#"

    Private ReadOnly _ObjectKey As String     ' the CI Common Name for which it applies - Validator or Depiction Type
    Public ReadOnly Property ObjectKey As String
        Get
            Return _ObjectKey
        End Get
    End Property

    Private ReadOnly _Filepath As String      ' the physical location of the report template file
    Public ReadOnly Property Filepath As String
        Get
            Return _Filepath
        End Get
    End Property

    Private ReadOnly _Description As String   ' short description of the report template
    Public ReadOnly Property Description As String
        Get
            Return _Description
        End Get
    End Property

    ''' <summary>
    ''' Expects a name shaped like "TEMPLATE#key description.ext". For example, "TEMPLATE#Server
    ''' Monthly summary.docx" gives ObjectKey "SERVER" and Description "Monthly summary".
    ''' </summary>
    Public Sub New(ByVal rzFileinfo As System.IO.FileInfo)
        _Filepath = rzFileinfo.FullName

        _ObjectKey = rzFileinfo.Name.Substring(TEMPLATE_PREFIX.Length).ToUpper  ' Chop off the template prefix
        ' The name must contain a space after the key. Otherwise IndexOf returns -1 and Substring
        ' throws.
        _ObjectKey = ObjectKey.Substring(0, ObjectKey.IndexOf(" "c))            ' Take everything before 1st space
        _ObjectKey = ObjectKey.Replace("#"c, ":"c)                              ' Replace delimiter char '#' with Weltavel Naming Convention standard, ':'

        ' 10 is the 9-character prefix plus the separating space. The Replace above keeps the
        ' key's length unchanged, so this offset still lines up.
        _Description = rzFileinfo.Name.Substring(10 + ObjectKey.Length)         ' Take everything after key 'TEMPLATE#key '
        _Description = Description.Substring(0, Description.Length - rzFileinfo.Extension.Length) 'Chop off file extension from Description
    End Sub

    ''' <summary>
    ''' Every object must be supported for the template to apply. One mismatch rejects the whole
    ''' set, and an empty set is rejected.
    ''' </summary>
    Public Function IsSupporting(ByVal rzWeltavelObjects As Common.WeltavelObjects) As Boolean
        If rzWeltavelObjects.Count = 0 Then Return False

        ' The collection is indexed from 1.
        For intIdx As Integer = 1 To rzWeltavelObjects.Count
            Dim zItem As Common.WeltavelObject = rzWeltavelObjects(intIdx)
            Select Case True
                Case TypeOf zItem Is Common.CIVersion
                    ' CIVersion -> Validator/Depiction type should be superclass of CIVersion. CIVersion key ends with ':V' ...Chop that
                    If Not ObjectKey.EndsWith(":V") Then Return False
                    ' Drops the two-character ":V" suffix to get the type to look for among the
                    ' version's ancestors.
                    Dim strVersionType As String = ObjectKey.Substring(0, ObjectKey.Length - 2)

                    ' If the object type (without type end characters) is not in the object's supertype collection, then this object is not supported
                    If Not gzSession.Cache.CITypes.GetAncestors(CType(zItem, Common.CIObject).CIType).Contains(strVersionType) Then Return False

                Case TypeOf zItem Is Common.CIStem OrElse TypeOf zItem Is Common.NonVersionableCI
                    ' NonVersionableCI -> Validator/Depiction type should be superclass
                    ' CIStem -> Validator/Depiction type should be superclass
                    If Not gzSession.Cache.CITypes.GetAncestors(CType(zItem, Common.CIObject).CIType).Contains(ObjectKey) Then Return False

                Case TypeOf zItem Is Common.CILink
                    ' CILink -> Validator/Depiction type should be exact
                    Dim zLink As Common.CILink = CType(zItem, Common.CILink)
                    ' Links need an exact match on the valid-link ID. Ancestors are not considered
                    ' for links.
                    If ObjectKey <> zLink.ValidLinkObjectID Then Return False

                    ' CILink -> Cannot report on unattached links
                    If zLink.SourceObjectID = "" OrElse zLink.TargetObjectID = "" Then Return False

                Case Else
                    Return False
            End Select

        Next

        Return True
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Execute the specified report template, using the specified set of objects
    ''' as input: fills the template with the objects as an item report writes them,
    ''' saves the result in the TEMP file store and opens it in the browser
    ''' </summary>
    ''' <param name="rzWeltavelObjects">The objects for which to run the report</param>
    ''' <param name="rzErr">Return the error type generated, if any.</param>
    ''' <returns>Zero, or the return code of the error added to rzErr</returns>
    Public Function Execute(ByVal rzWeltavelObjects As Common.WeltavelObjects, ByRef rzErr As Common.ErrorInfo) As Integer

        If Not IO.File.Exists(Filepath) Then Return rzErr.AddError(WeltavelWebGuiError.CWG003(Filepath))

        ' Execute is given no window: the report opens in the window of the current call
        Dim zBrowserWindow As Wasp.WebBrowserWindow = Wasp.UserCallContext.BrowserWindow

        Dim zItems As Common.LiveObjects = ItemPrinter.GetItemsForPrinting(zBrowserWindow, rzWeltavelObjects.KeyList)
        If zItems Is Nothing Then Return 0 ' GetItemsForPrinting has shown its error

        Dim strHtml As String
        Try
            strHtml = New HTMLReport(Filepath, New ItemPrinter(zItems).GetItemsHtml(), Description).GenerateHtml
        Catch ex As IO.IOException
            Return rzErr.AddError(WeltavelWebGuiError.CWG004(Filepath, ex))
        End Try

        Dim strFilename As String = WeltavelCommonFunctions.GetWeltavelTempFileName(Description, IO.Path.GetExtension(Filepath))
        Dim strFilepath As String = IO.Path.Combine(WeltavelAppManager.GetTempFilesFilepath(), strFilename)
        Try
            IO.File.WriteAllText(strFilepath, strHtml)
        Catch ex As IO.IOException
            Return rzErr.AddError(WeltavelWebGuiError.CWG005(strFilepath, ex))
        End Try

        Try
            zBrowserWindow.DownloadFile(WeltavelAppManager.FILESTORE_TEMP, strFilename, "", True)
        Catch ex As Exception
            Return rzErr.AddError(WeltavelWebGuiError.CWG006(strFilepath, ex.Message))
        End Try

        Return 0
    End Function

End Class
