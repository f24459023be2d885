' Turns context supplied by the caller into ready-made WeltavelError values for the web GUI. That
' context can be exceptions, file paths, object IDs, SQL, CQL or plug-in names. Each Shared
' function formats a short message and a longer detail string, then passes them to the
' WeltavelError constructor along with a code, a number fixed per code and a trailing 0 that every
' call passes. The functions keep no shared state and do not call one another, except CWG056,
' which puts CWG056Text at the front of its detail, so they can be called in any order. Exceptions
' are mostly rendered with ToString, so stack traces and inner exceptions end up in the detail
' text. The SqlClient, Reflection and Text imports serve CWG077, CWG002 and the StringBuilder in
' CWG002.
Imports System.Data.SqlClient
Imports System.Reflection
Imports ZalvaRen.Weltavel.Common
Imports System.Text

''' <summary>
''' Builds the web GUI's numbered messages. Every member is Shared and only builds and returns a new
''' WeltavelError. Nothing here throws, logs or displays it, so the caller decides what happens to the
''' result. Each function uses its own code string.
''' </summary>
Public Class WeltavelWebGuiError
    Inherits WeltavelError

#Region " Web GUI Errors "

    Public Shared Function CWG001(ByVal rzPlugIn As WeltavelWebPlugIn, ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
            "CWG001C", _
            "Unhandled exception occurred in Plug-In. You should report this to your Administrator", _
            "Plug-In class:" & rzPlugIn.Classname & vbCrLf & "Exception: " & rzEx.ToString, _
            20, 0 _
        )

    End Function

    ''' <summary>
    ''' The outer ReflectionTypeLoadException is not rendered here. The detail is built only from
    ''' the Message of each entry in its LoaderExceptions array, so stack traces of the individual
    ''' load failures are not kept.
    ''' </summary>
    Public Shared Function CWG002(ByVal rstrFilePath As String, ByVal rzEx As ReflectionTypeLoadException) As WeltavelError

        ' Collects the loader messages before the single constructor call below.
        Dim lstrMsg As New StringBuilder

        ' Each message is followed by CRLF, so two loader failures "A" and "B" give "Loader
        ' Exceptions: A\r\nB\r\n", with a trailing line break. An empty array leaves the detail as
        ' just the label.
        For Each lzEx As Exception In rzEx.LoaderExceptions
            lstrMsg.Append(lzEx.Message)
            lstrMsg.Append(vbCrLf)
        Next

        Return New WeltavelError( _
            "CWG002C", _
            "Unhandled exception occurred whilst loading Plug-Ins from " & rstrFilePath, _
            "Loader Exceptions: " & lstrMsg.ToString, _
            20, 0 _
        )

    End Function

    ''' <summary>
    ''' Takes no exception, so the detail holds only the path. CWG004 adds an IOException for a
    ''' failed read of the same kind of template.
    ''' </summary>
    Public Shared Function CWG003(ByVal rstrFilePath As String) As WeltavelError

        Return New WeltavelError( _
            "CWG003S", _
            "Report template not found", _
            "Template file path: " & rstrFilePath, _
            12, 0 _
        )

    End Function

    ''' <summary>
    ''' Path and exception go on separate lines of the detail, in the same layout CWG005 uses for
    ''' the temporary report file.
    ''' </summary>
    Public Shared Function CWG004(ByVal rstrFilePath As String, ByVal rzEx As IO.IOException) As WeltavelError

        Return New WeltavelError( _
            "CWG004S", _
            "IO Exception thrown whilst attempting to read report template", _
            "Template file path: " & rstrFilePath & vbCrLf & "Exception: " & rzEx.ToString, _
            12, 0 _
        )

    End Function

    ''' <summary>
    ''' Mirrors CWG004 but for writing. The code and message are the only things that tell a failed
    ''' write of the temporary file from a failed template read.
    ''' </summary>
    Public Shared Function CWG005(ByVal rstrFilePath As String, ByVal rzEx As IO.IOException) As WeltavelError

        Return New WeltavelError( _
            "CWG005S", _
            "IO Exception thrown whilst attempting to write temporary report file", _
            "File path: " & rstrFilePath & vbCrLf & "Exception: " & rzEx.ToString, _
            12, 0 _
        )

    End Function

    ''' <summary>
    ''' Takes a message string rather than an exception, so the detail carries only the text the
    ''' caller passes, with no stack trace.
    ''' </summary>
    Public Shared Function CWG006(ByVal rstrFilePath As String, ByVal rstrFileViewerMsg As String) As WeltavelError

        Return New WeltavelError( _
            "CWG006S", _
            "Error starting file viewer", _
            "File path: " & rstrFilePath & vbCrLf & "Error: " & rstrFileViewerMsg, _
            12, 0 _
        )

    End Function

    ''' <summary>
    ''' Covers any XML parse failure. The exception is not narrowed to an XML type, so the caller
    ''' may pass whatever was caught.
    ''' </summary>
    Public Shared Function CWG007(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
            "CWG007E", _
            "Exception occurred whilst parsing XML", _
            "Exception: " & rzEx.ToString, _
            8, 0 _
        )

    End Function

    ''' <summary>
    ''' Both IDs go on one detail line separated by a comma. The function does not compare them; the
    ''' caller decides that a change happened.
    ''' </summary>
    Public Shared Function CWG008(ByVal rstrOldObjID As String _
                                  , ByVal rstrNewObjID As String _
                                  ) As WeltavelError

        Return New WeltavelError( _
              "CWG008E" _
            , "Object ID cannot be changed during update" _
            , "Old Object ID: " & rstrOldObjID & ", New Object ID: " & rstrNewObjID _
            , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' CWG009 and CWG010 share the same single-ID detail layout and differ only in code and
    ''' message.
    ''' </summary>
    Public Shared Function CWG009(ByVal rstrNewObjID As String _
                                  ) As WeltavelError

        Return New WeltavelError( _
              "CWG009E" _
            , "An object already exists in the cache with this Object ID" _
            , "New Object ID: " & rstrNewObjID _
            , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Reports an ID rejected for the object's type. What counts as valid is decided by the caller,
    ''' not here.
    ''' </summary>
    Public Shared Function CWG010(ByVal rstrNewObjID As String _
                                  ) As WeltavelError

        Return New WeltavelError( _
              "CWG010E" _
            , "Invalid Object ID for this type of object" _
            , "New Object ID: " & rstrNewObjID _
            , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Wraps any exception raised while sections and fields are set up. The detail is just the
    ''' labelled exception text.
    ''' </summary>
    Public Shared Function CWG011(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
            "CWG011E", _
            "Error setting up Sections and Fields", _
            "Exception: " & rzEx.ToString, _
            8, 0 _
        )

    End Function

    ''' <summary>
    ''' Produces the same message and detail as CWG036 and differs only in its code, which matters
    ''' when searching logs by text.
    ''' </summary>
    Public Shared Function CWG012(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
            "CWG012E", _
            "Error Initializing Form", _
            "Exception: " & rzEx.ToString, _
            8, 0 _
        )

    End Function

    ''' <summary>
    ''' The detail lists the expression before and after resolution, each on its own line, followed
    ''' by the exception. A reader can see what the substitution step produced before execution
    ''' failed.
    ''' </summary>
    Public Shared Function CWG013(ByVal rzEx As Exception _
                                  , ByVal rstrUnresolvedExpression As String _
                                  , ByVal rstrResolvedExpression As String _
                                  ) As WeltavelError

        Return New WeltavelError( _
               "CWG013E" _
             , "Error performing Custom Action" _
             , _
             "Unresolved Expression to execute : " & rstrUnresolvedExpression & vbCrLf & _
             "Resolved Expression to execute : " & rstrResolvedExpression & vbCrLf & _
             "Exception: " & rzEx.ToString _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The message and the support-contact part of the detail are fixed text. Only the exception at
    ''' the end varies, after a blank line.
    ''' </summary>
    Public Shared Function CWG014(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
            "CWG014C", _
            "A serious error has occurred.  You should report this error to Weltavel Technical Support. Weltavel will terminate when you close this window", _
            "It will really help us to diagnose the problem if you can repeat it and provide a full description of the circumstances in which it occurs" & vbCrLf & _
                    "You can do this by contacting the Brightline Software Support Team by telephone or by emailing details to support@brightline.example." & vbCrLf & vbCrLf & _
                    "Exception: " & rzEx.ToString, _
            20, 0 _
        )

    End Function

    ''' <summary>
    ''' Fixed message suggesting a version mismatch. The exception is the only variable content.
    ''' </summary>
    Public Shared Function CWG015(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
            "CWG015S", _
            "The Query Editor is unable to load specified query. It may have been created in an earlier, incompatible version", _
            "Exception: " & rzEx.ToString, _
            12, 0 _
        )

    End Function


    ''' <summary>
    ''' String.Format renders the Long with default formatting and adds no unit. ("a.pdf", 1048576)
    ''' gives "File a.pdf is larger than the maximum file size permitted 1048576". The detail is an
    ''' empty string.
    ''' </summary>
    Public Shared Function CWG016(rFilename As String, rMaxFileSize As Long) As WeltavelError

        Return New WeltavelError( _
            "CWG016E", _
            String.Format("File {0} is larger than the maximum file size permitted {1}", rFilename, rMaxFileSize), _
            "", _
            8, 0 _
        )

    End Function

    ''' <summary>
    ''' The object ID is placed in the message and the detail is left empty.
    ''' </summary>
    Public Shared Function CWG017(rObjectId As String) As WeltavelError

        Return New WeltavelError( _
            "CWG017E", _
            String.Format("No history found for Weltavel object id {0}", rObjectId), _
            "", _
            8, 0 _
        )

    End Function


    ''' <summary>
    ''' The file name goes into the message inside single quotes, and the exception goes into the
    ''' detail.
    ''' </summary>
    Public Shared Function CWG018(ByVal rstrFileName As String, ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
            "CWG018S", _
            "Exception occurred whilst trying to create file '" & rstrFileName & "'", _
            "Exception: " & rzEx.ToString, _
            12, 0 _
        )

    End Function
    ''' <summary>
    ''' Has no parameters, but each call still builds a separate new instance.
    ''' </summary>
    Public Shared Function CWG019() As WeltavelError

        Return New WeltavelError( _
            "CWG019I", _
            "No job logs found", _
            "", _
            1, 0 _
        )

    End Function
    ''' <summary>
    ''' The field name appears only in the detail, where two possible causes are listed line by
    ''' line. The message is fixed and the detail ends with two CRLFs and a space.
    ''' </summary>
    Public Shared Function CWG020(ByVal rstrGroupByField As String) As WeltavelError

        Return New WeltavelError( _
            "CWG020E", _
            "Warning : Field not found trying to Summarise data. ", _
            "Exception: Summary field '" & rstrGroupByField & "' does not exist." & vbCrLf & _
                    "This may be because " & vbCrLf & _
                    " 1) the field does not exist" & vbCrLf & _
                    " 2) the field is valid but all selected items have <blank> data values for it and therefore it cannot be used to summarise on." & vbCrLf & vbCrLf & _
                    " ", _
            8, 0 _
        )

    End Function

    ''' <summary>
    ''' CWG021, CWG022 and CWG054 share the same refresh advice followed by a blank line and the
    ''' exception. CWG021 and CWG022 pass 12 while CWG054 passes 8.
    ''' </summary>
    Public Shared Function CWG021(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG021E" _
             , "Exception occurred whilst trying to create a Chart. " _
             , "This can sometimes be caused by the underlying data being changed by another user. Try refreshing the screen." & vbCrLf & vbCrLf & "Exception: " & rzEx.ToString _
             , 12, 0 _
        )

    End Function

    ''' <summary>
    ''' Same detail layout as CWG021, for a failed export.
    ''' </summary>
    Public Shared Function CWG022(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG022E" _
             , "Exception occurred whilst trying to Export. " _
             , "This can sometimes be caused by the underlying data being changed by another user. Try refreshing the screen." & vbCrLf & vbCrLf & "Exception: " & rzEx.ToString _
             , 12, 0 _
        )

    End Function

    ''' <summary>
    ''' Accepts any exception and renders it with ToString. CWG077 instead takes a SqlException,
    ''' reports only its Message and puts the SQL text in the detail.
    ''' </summary>
    Public Shared Function CWG023(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG023E" _
             , "Exception occurred executing the SQL. " _
             , "Exception: " & rzEx.ToString _
             , 12, 0 _
        )

    End Function

    ''' <summary>
    ''' The second argument is a plain string, so although it is labelled "Exception:" the detail
    ''' holds only what the caller passes.
    ''' </summary>
    Public Shared Function CWG024(ByVal rstrFilename As String, ByVal rstrMsg As String) As WeltavelError

        Return New WeltavelError( _
               "CWG024E" _
             , "Error opening file : " & rstrFilename _
             , "Exception: " & rstrMsg _
             , 12, 0 _
        )

    End Function

    ''' <summary>
    ''' The fixed explanation and the exception text are separated only by a line break. No
    ''' "Exception: " label is placed before ToString.
    ''' </summary>
    Public Shared Function CWG025(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG025E" _
             , "Too many files have been selected." _
             , "Exception: There is a Microsoft imposed limit to the number of files that can be selected which depends on the length of the names of the files. Please select the files you wish to add in smaller batches." & vbCrLf & rzEx.ToString _
             , 12, 0 _
        )

    End Function

    ''' <summary>
    ''' Generic wrapper for a failed file add, with the labelled exception as the detail.
    ''' </summary>
    Public Shared Function CWG026(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG026E" _
             , "Error adding files." _
             , "Exception: " & rzEx.ToString _
             , 12, 0 _
        )

    End Function

    ''' <summary>
    ''' An informational result: the stem name is quoted in the message and the detail is empty.
    ''' </summary>
    Public Shared Function CWG027(ByVal rstrCIStemName As String) As WeltavelError

        Return New WeltavelError( _
               "CWG027I" _
             , "There are no versions for '" & rstrCIStemName & "'" _
             , "" _
             , 1, 0 _
        )

    End Function

    ''' <summary>
    ''' The field title goes into the message, and the field ID and bad value go into the detail.
    ''' ("Owner", "F7", "abc") gives the detail "FieldId: F7, Invalid value: abc". The reset
    ''' mentioned in the message is not done here.
    ''' </summary>
    Public Shared Function CWG028(ByVal rstrFieldTitle As String, ByVal rstrFieldId As String, ByVal rstrInvalidValue As String) As WeltavelError

        Return New WeltavelError( _
               "CWG028W" _
             , String.Format("Invalid Group/User reference found in field '{0}'. Resetting to blank", rstrFieldTitle) _
             , String.Format("FieldId: {0}, Invalid value: {1}", rstrFieldId, rstrInvalidValue) _
             , 4, 0 _
        )

    End Function

    ''' <summary>
    ''' The detail is the bare exception text with no label. This call passes 12, while the similar
    ''' CWG030 passes 8.
    ''' </summary>
    Public Shared Function CWG029(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG029E" _
             , "Error pasting clipboard contents." _
             , rzEx.ToString _
             , 12, 0 _
        )

    End Function

    ''' <summary>
    ''' Same layout as CWG029, for a failed drop of a file.
    ''' </summary>
    Public Shared Function CWG030(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG030E" _
             , "Error dropping file." _
             , rzEx.ToString _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Builds the most detailed message in this class: a tab-aligned summary of the field being
    ''' initialised, optional XML dumps of the objects involved, and then the exception.
    ''' </summary>
    Public Shared Function CWG031(ByVal rzEx As Exception, ByVal rzFormDisplayItem As FormDisplayItem, ByVal rzFieldDef As FieldDef, ByVal rzFieldRule As FieldRule, ByVal rstrObjectDesc As String, ByVal rstrDataValue As String, ByVal rstrActivity As String) As WeltavelError

        ' Both strings start empty, so an object passed as Nothing adds nothing to the detail and
        ' leaves its lines blank.
        Dim lstrDetailXml As String = ""
        Dim lstrFieldDefName As String = ""

        ' XML blocks are added in a fixed order: form display item, field definition, field rule.
        ' Each has a header line and is followed by a blank line.
        If rzFormDisplayItem IsNot Nothing Then
            lstrDetailXml = "FormDisplayItem" & vbCrLf & rzFormDisplayItem.GetXMLFormattedString & vbCrLf & vbCrLf
        End If
        ' The field name line is filled only when a field definition is supplied; otherwise "Field
        ' Name :" is followed by nothing.
        If rzFieldDef IsNot Nothing Then
            lstrDetailXml = lstrDetailXml & "Field Def" & vbCrLf & rzFieldDef.GetXMLFormattedString & vbCrLf & vbCrLf
            lstrFieldDefName = rzFieldDef.Name
        End If

        If rzFieldRule IsNot Nothing Then
            lstrDetailXml = lstrDetailXml & "Field Rule" & vbCrLf & rzFieldRule.GetXMLFormattedString & vbCrLf & vbCrLf
        End If

        ' The detail lists field ID, name, section, object description, activity and data value,
        ' then a blank line, the XML blocks and finally the exception. Extra vbTab characters on
        ' the shorter labels line the values up.
        Return New WeltavelError( _
               "CWG031E" _
             , "Error Initializing """ & rzFormDisplayItem.LabelText & """" _
             , _
            "Field ID : " & vbTab & vbTab & rzFormDisplayItem.ObjectID & vbCrLf & _
            "Field Name : " & vbTab & vbTab & lstrFieldDefName & vbCrLf & _
            "Section : " & vbTab & vbTab & rzFormDisplayItem.SectionID & vbCrLf & _
            "Object Desc : " & vbTab & rstrObjectDesc & vbCrLf & _
            "Activity : " & vbTab & vbTab & rstrActivity & vbCrLf & _
            "Data value : " & vbTab & rstrDataValue & vbCrLf & vbCrLf & _
            lstrDetailXml & vbCrLf & _
            "Exception: " & rzEx.ToString & vbCrLf _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Every value comes from the ItemDisplayFieldException itself. The field definition ID appears
    ''' in both message and detail, and the definition's XML is placed last.
    ''' </summary>
    Public Shared Function CWG032(ByVal ex As ItemDisplayFieldException) As WeltavelError

        Return New WeltavelError( _
            "CWG032E", _
            String.Format("Error Initializing Field '{0}' - Invalid Field Type of '{1}'", ex.FieldDef.ID, ex.FieldType), _
            ("FieldDef ID " & vbTab & ex.FieldDef.ID) & vbCrLf & _
                    ("Object Desc : " & vbTab & ex.ObjectDesc) & vbCrLf & _
                    "Field Def" & vbCrLf & ex.FieldDef.GetXMLFormattedString, _
            8, 0 _
        )

    End Function

    ''' <summary>
    ''' rstrFunction is used as a verb in the sentence. Passing "print" gives "Error attempting to
    ''' print chart." The detail is the bare exception text.
    ''' </summary>
    Public Shared Function CWG033(ByVal rzEx As Exception, ByVal rstrFunction As String) As WeltavelError

        Return New WeltavelError( _
               "CWG033E" _
             , "Error attempting to " & rstrFunction & " chart." _
             , rzEx.ToString _
             , 12, 0 _
        )

    End Function

    ''' <summary>
    ''' The detail is the unlabelled exception text for a failed copy of the grid.
    ''' </summary>
    Public Shared Function CWG034(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG034E" _
             , "Error copying the grid to Excel." _
             , rzEx.ToString _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The label and the object ID are joined without a space. LabelText "Name" with ObjectID "F1"
    ''' gives "Error Processing Field Name(F1)".
    ''' </summary>
    Public Shared Function CWG035(ByVal rzEx As Exception, ByVal rzFDI As FormDisplayItem) As WeltavelError

        Return New WeltavelError( _
               "CWG035E" _
             , "Error Processing Field " & rzFDI.LabelText & "(" & rzFDI.ObjectID & ")" _
             , "Exception: " & rzEx.ToString _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Identical text to CWG012 under a different code.
    ''' </summary>
    Public Shared Function CWG036(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG036E" _
             , "Error Initializing Form" _
             , "Exception: " & rzEx.ToString _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The caller's text is appended to the message itself and the detail is empty, unlike CWG024,
    ''' which keeps its text in the detail.
    ''' </summary>
    Public Shared Function CWG037(ByVal rstrMsg As String) As WeltavelError

        Return New WeltavelError( _
               "CWG037S" _
             , "Error whilst opening file: " & rstrMsg _
             , "" _
             , 12, 0 _
        )

    End Function
    ''' <summary>
    ''' Wraps an exception raised while a cache item is validated.
    ''' </summary>
    Public Shared Function CWG038(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG038E" _
             , "Error validating Cache Item" _
             , "Exception: " & rzEx.ToString _
             , 8, 0 _
        )

    End Function


    ''' <summary>
    ''' CWG039 and CWG040 differ only in code and in whether saving or printing the document failed.
    ''' </summary>
    Public Shared Function CWG039(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG039E" _
             , "Exception occurred whilst saving Word document" _
             , "Exception: " & rzEx.ToString _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Same layout as CWG039, for a failed print of the document.
    ''' </summary>
    Public Shared Function CWG040(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG040E" _
             , "Exception occurred whilst printing Word document" _
             , "Exception: " & rzEx.ToString _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The path is quoted in the message and the detail is empty. CWG003, CWG076 and CWG128 report
    ''' missing files under other codes and numbers.
    ''' </summary>
    Public Shared Function CWG041(ByVal rstrTemplatePath As String) As WeltavelError

        Return New WeltavelError( _
               "CWG041E" _
             , "Template file '" & rstrTemplatePath & "' does not exist" _
             , "" _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The relative path goes into the message. The full path and the exception text are joined
    ''' directly in the detail, with nothing between them.
    ''' </summary>
    Public Shared Function CWG042(rstrRelativePath As String, rstrFullPath As String, rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG042E" _
             , String.Format("Unable to remove PlugIn '{0}'. Do you have another open instance of Weltavel using the PlugIn? If so close it and restart", rstrRelativePath) _
             , "Full path: " & rstrFullPath & "Exception: " & rzEx.ToString _
             , 8, 0 _
        )

    End Function
    ''' <summary>
    ''' No parameters. The message states the consequence for the session, and the detail is empty.
    ''' </summary>
    Public Shared Function CWG043() As WeltavelError

        Return New WeltavelError( _
               "CWG043W" _
             , "Failed to load PlugIns. PlugIns will not be available in this session" _
             , "" _
             , 4, 0 _
        )

    End Function

    ''' <summary>
    ''' The cache type is used as a noun in the sentence. ("Status", "S1") gives "Requested Status
    ''' does not exist. ID='S1'."
    ''' </summary>
    Public Shared Function CWG044(ByVal rstrCacheType As String _
                                  , ByVal rstrCacheID As String _
                                  ) As WeltavelError

        Return New WeltavelError( _
              "CWG044W" _
            , "Requested " & rstrCacheType & " does not exist. ID='" & rstrCacheID & "'." _
            , "" _
            , 4, 0 _
        )

    End Function

    ''' <summary>
    ''' The KeyList's ToString output is appended right after the colon in the detail, with no space
    ''' or line break.
    ''' </summary>
    Public Shared Function CWG045(ByVal rzInvalidStatusIDs As KeyList _
                                  ) As WeltavelError

        Return New WeltavelError( _
              "CWG045W" _
            , "Requested Status ID(s) does not exist." _
            , "The following Status ID(s) was requested but does not exist in the cache :" & rzInvalidStatusIDs.ToString _
            , 4, 0 _
        )

    End Function

    ''' <summary>
    ''' Although the code ends in W, this call passes 1. The detail holds the raw parameters on
    ''' their own line, then a blank line and the exception.
    ''' </summary>
    Public Shared Function CWG046(ByVal rstrCommandLineParms As String _
                                  , ByVal rzEx As Exception _
                                  ) As WeltavelError

        Return New WeltavelError( _
              "CWG046W" _
            , "Invalid command line parameters." _
            , "The following errors occured processing the command line parameter : " & vbCrLf & rstrCommandLineParms & vbCrLf & vbCrLf & rzEx.ToString _
            , 1, 0 _
        )

    End Function

    ''' <summary>
    ''' Wraps an exception from building the parent item types.
    ''' </summary>
    Public Shared Function CWG047(rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
              "CWG047E" _
            , "Exception occurred whilst building the parent item types." _
            , "Exception: " & rzEx.ToString _
            , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Wraps an exception from showing the process modeller form.
    ''' </summary>
    Public Shared Function CWG048(rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
              "CWG048E" _
            , "Exception occurred whilst displaying the Process Modeller form" _
            , "Exception: " & rzEx.ToString _
            , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The caller's import log is copied into the detail as given. The message already states that
    ''' some links failed.
    ''' </summary>
    Public Shared Function CWG049(ByVal rstrImportLinkLog As String) As WeltavelError

        Return New WeltavelError( _
              "CWG049W" _
            , "Link import complete - not all links created successfully" _
            , "Log details: " & rstrImportLinkLog _
            , 4, 0 _
        )

    End Function

    ''' <summary>
    ''' Takes names and IDs in pairs, first item then second, in the same order CWG051 uses. This is
    ''' the refusal case and CWG051 is the success case, and both pass 1.
    ''' </summary>
    Public Shared Function CWG050( _
                        ByVal rstrItemCIName1 As String _
                        , ByVal rstrCIID1 As String _
                        , ByVal rstrItemCIName2 As String _
                        , ByVal rstrCIID2 As String _
                        ) As WeltavelError

        Return New WeltavelError( _
               "CWG050I" _
             , "Cannot create a Link between '" & rstrItemCIName1 & "' (" & rstrCIID1 & ") and '" & rstrItemCIName2 & "' (" & rstrCIID2 & ") as it would cause a duplicate link." _
             , "" _
             , 1, 0 _
        )

    End Function

    ''' <summary>
    ''' The success message for a created link, with each item's ID in brackets after its name.
    ''' </summary>
    Public Shared Function CWG051( _
                        ByVal rstrItemCIName1 As String _
                        , ByVal rstrCIID1 As String _
                        , ByVal rstrItemCIName2 As String _
                        , ByVal rstrCIID2 As String _
                        ) As WeltavelError

        Return New WeltavelError( _
               "CWG051I" _
             , "Link created between '" & rstrItemCIName1 & "' (" & rstrCIID1 & ") and '" & rstrItemCIName2 & "' (" & rstrCIID2 & ")." _
             , "" _
             , 1, 0 _
        )

    End Function

    ''' <summary>
    ''' A fixed informational message with an empty detail.
    ''' </summary>
    Public Shared Function CWG052() As WeltavelError

        Return New WeltavelError( _
               "CWG052I" _
             , "Import of Relationships complete" _
             , "" _
             , 1, 0 _
        )

    End Function

    ''' <summary>
    ''' The Integer is converted to text by the &amp; operator. 250 gives "Read 250 records from
    ''' external data source".
    ''' </summary>
    Public Shared Function CWG053(rintEDSRowCount As Integer) As WeltavelError

        Return New WeltavelError( _
               "CWG053I" _
             , "Read " & rintEDSRowCount & " records from external data source" _
             , "" _
             , 1, 0 _
        )

    End Function

    ''' <summary>
    ''' Same refresh advice as CWG021 and CWG022, but passes 8.
    ''' </summary>
    Public Shared Function CWG054(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG054E" _
             , "Exception occurred whilst trying to export the data to a Grid. " _
             , "This can sometimes be caused by the underlying data being changed by another user. Try refreshing the screen." & vbCrLf & vbCrLf & "Exception: " & rzEx.ToString _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Wraps an exception from loading items.
    ''' </summary>
    Public Shared Function CWG055(rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG055E" _
             , "Exception occurred whilst trying to load Items. " _
             , "Exception: " & rzEx.ToString _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Accepts only a Win32Exception. The detail is the CWG056Text prose, which ends with two
    ''' CRLFs, so "Exception: " starts after a blank line.
    ''' </summary>
    Public Shared Function CWG056(rzEx As System.ComponentModel.Win32Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG056S" _
             , "Serious error in the Microsoft .Net Framework.  System.ComponentModel.Win32Exception: Error creating window handle." _
             , CWG056Text() & "Exception: " & rzEx.ToString _
             , 12, 0 _
        )

    End Function

    ''' <summary>
    ''' The only member here that returns a String rather than a WeltavelError. Being Public, it can
    ''' also supply the same prose where no error object is wanted. The + operator acts as
    ''' concatenation because every operand is a String.
    ''' </summary>
    Public Shared Function CWG056Text() As String
        Return "Serious error in the Microsoft .Net Framework." + vbCrLf + _
               "This is a Microsoft error that is irritating, unstoppable, unpredictable, vague, " + _
               "woolly and along the lines of ""I've run out of resources to process your request"". It " + _
               "occurs when Microsoft's .Net framework fails to process a standard request, this is " + _
               "probably (but by no means exclusively) due to opening too many windows. Irritatingly it " + _
               "is impossible to predict when this error will occur so it cannot be avoided. When it has " + _
               "occured it is not possible to stop the application terminating. As you can see, it is not " + _
               "even possible to display the standard Weltavel Error form. The reasonable question ""How " + _
               "many screens can I have open before I get this?"" cannot be answered as it depends on " + _
               "system resourses and what else is running at the time. " + vbCrLf + vbCrLf + _
               "Brightline Software apologise for this unacceptable error, if it was possible to avoid it we would." + vbCrLf + vbCrLf
    End Function

    ''' <summary>
    ''' Wraps an exception from saving a query.
    ''' </summary>
    Public Shared Function CWG057(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
               "CWG057E" _
             , "Exception occurred whilst saving query" _
             , "Exception: " & rzEx.ToString _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The settings file name and the key of the failing row are placed on their own lines, so the
    ''' row can be found and then corrected or removed as the detail suggests.
    ''' </summary>
    Public Shared Function CWG058(ByVal rzEx As Exception, ByVal rstrQueryKey As String, ByVal rstrSettingsFileName As String) As WeltavelError

        Return New WeltavelError( _
               "CWG058S" _
             , "Corrupt Query found in the Weltavel Settings File." _
             , "There was an error reading a Query from the Weltavel Settings file" & vbCrLf & _
                    "Settings File : " & rstrSettingsFileName & vbCrLf & _
                    "Key of offending row : " & rstrQueryKey & vbCrLf & _
                    "Recommended action : correct or delete the row from the Settings file." & vbCrLf & vbCrLf & _
                    "Exception caused: " & vbCrLf & rzEx.ToString _
             , 12, 0 _
        )

    End Function




    ''' <summary>
    ''' The stem IDs come from KeyList.ToString and are wrapped in single quotes, followed by the
    ''' exception on the next line.
    ''' </summary>
    Public Shared Function CWG059(ByVal rzEx As Exception, ByVal rzStemIDs As KeyList) As WeltavelError

        Return New WeltavelError( _
               "CWG059E" _
             , "Error selecting Versions." _
             , "There was an error selecting the Versions for Stem(s): '" & rzStemIDs.ToString & "'" & vbCrLf & _
                    "Exception caused: " & vbCrLf & rzEx.ToString _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' CWG060 and CWG061 take no parameters. One reports a duplicate on update and the other a
    ''' duplicate on create.
    ''' </summary>
    Public Shared Function CWG060() As WeltavelError

        Return New WeltavelError( _
               "CWG060E" _
             , "The updated access list entry will create a duplicate. The update has been ignored." _
             , "" _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Fixed text for a rejected duplicate create, with an empty detail.
    ''' </summary>
    Public Shared Function CWG061() As WeltavelError

        Return New WeltavelError( _
               "CWG061E" _
             , "Attempt to create a duplicate access list entry. The create has been ignored." _
             , "" _
             , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The word "Ignored" in the message describes what the caller does. Nothing is ignored or
    ''' undone here.
    ''' </summary>
    Public Shared Function CWG062(rstrItemName As String) As WeltavelError

        Return New WeltavelError( _
               "CWG062W" _
             , "Unable to add a relationship with '" & rstrItemName & "' as it will create a duplicate. Ignored." _
             , "" _
             , 4, 0 _
        )

    End Function

    ''' <summary>
    ''' Passes 4 like CWG062, for a relationship from an item to itself.
    ''' </summary>
    Public Shared Function CWG063(rstrItemName As String) As WeltavelError

        Return New WeltavelError( _
               "CWG063W" _
             , "'" & rstrItemName & "' cannot have a relationship with itself. Ignored." _
             , "" _
             , 4, 0 _
        )

    End Function

    ''' <summary>
    ''' The label "Exception:" has no trailing space before the exception text.
    ''' </summary>
    Public Shared Function CWG064(rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
           "CWG064E" _
         , "Error creating links." _
         , "Exception:" & rzEx.ToString() _
         , 8, 0 _
        )

    End Function


    ''' <summary>
    ''' The user ID is quoted in the message and the detail is empty.
    ''' </summary>
    Public Shared Function CWG065(rstrUserid As String) As WeltavelError

        Return New WeltavelError( _
           "CWG065E" _
         , "There are no databases accessible by user '" & rstrUserid & "' on this server." _
         , "" _
         , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The detail is the bare exception text for a failed print of the grid.
    ''' </summary>
    Public Shared Function CWG067(rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
           "CWG067E" _
         , "Error printing Grid." _
         , rzEx.ToString() _
         , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The plug-in type name appears in both message and detail. The detail also gives the path and
    ''' puts the exception on its own line.
    ''' </summary>
    Public Shared Function CWG068(rstrFilePath As String, rstrPluginTypeName As String, ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
           "CWG068E" _
         , "Errror loading Plugin : " & rstrPluginTypeName _
         , "Path : " & rstrFilePath & vbCrLf & _
                    "Plugin Type Name : " & rstrPluginTypeName & vbCrLf & _
                    "Exception : " & vbCrLf & rzEx.ToString() _
         , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The source description begins the detail, and the control format text follows on its own
    ''' tab-indented line.
    ''' </summary>
    Public Shared Function CWG069(rstrSourceDesc As String, rstrPlugInClassName As String, rstrControlFormatText As String) As WeltavelError

        Return New WeltavelError( _
           "CWG069E" _
         , "The Requested PlugIn (" & rstrPlugInClassName & ") does not exist" _
         , _
                rstrSourceDesc & " is trying to run Plug-In '" & rstrPlugInClassName & "' which does not exist" & vbCrLf & _
                "Form Display Item's Control Format text : " & vbCrLf & _
                vbTab & rstrControlFormatText _
         , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The actual and expected plug-in type strings are shown on separate lines, so a mismatch can
    ''' be read directly.
    ''' </summary>
    Public Shared Function CWG070(rstrSourceDesc As String, rstrPlugInClassName As String, rstrActualPlugInType As String, rstrExpectedPlugInType As String) As WeltavelError

        Return New WeltavelError( _
           "CWG070E" _
         , "The Requested PlugIn (" & rstrPlugInClassName & ") is not of the correct Plug-In type for this context" _
         , _
                rstrSourceDesc & " is trying to run a Plug-In which is not of the correct Plug-In type" & vbCrLf & _
                "Plug-In ClassName : " & rstrPlugInClassName & vbCrLf & _
                "Actual Plug-In Type : " & rstrActualPlugInType & vbCrLf & _
                "Expected Plug-In Type : " & rstrExpectedPlugInType _
         , 8, 0 _
        )

    End Function


    ''' <summary>
    ''' The custom action's control format text is included with the exception, which starts on a
    ''' new line.
    ''' </summary>
    Public Shared Function CWG071(ex As Exception, rstrPlugInClassName As String, rstrCAControlFormatText As String) As WeltavelError

        Return New WeltavelError( _
           "CWG071E" _
         , "Exception executing PlugIn '" & rstrPlugInClassName & "'" _
         , _
                "Exception executing a plugin" & vbCrLf & _
                "Plug-In : " & rstrPlugInClassName & vbCrLf & _
                "Custom Action ControlFormat : " & rstrCAControlFormatText & vbCrLf & _
                "Exception : " & vbCrLf & _
                         ex.ToString _
         , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The message asks the user to refresh, and the detail holds the exception on its own line.
    ''' </summary>
    Public Shared Function CWG072(rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
           "CWG072E" _
         , "An Unhandled exception occurred displaying the list of Items. Please refresh the screen and try again." _
         , _
                "Exception: " & vbCrLf & rzEx.ToString _
         , 8, 0 _
        )

    End Function


    ''' <summary>
    ''' Passes 4. The returned IDs that will not be shown are listed last, using KeyList.ToString.
    ''' </summary>
    Public Shared Function CWG073(rstrPlugInClassName As String, rzIDList As KeyList) As WeltavelError

        Return New WeltavelError( _
           "CWG073W" _
         , "The Requested PlugIn (" & rstrPlugInClassName & ") is returning items that cannot be displayed. Please contact the author of the plug-in." _
         , _
                      "Plug-In ClassName : " & rstrPlugInClassName & vbCrLf & _
                      "The Plug-in is returning Items not are not of type 'CIObject' (Items, Versions or Stems) and these cannot be displayed" & vbCrLf & _
                      "The following Items will not be displayed : " & vbCrLf & _
                        rzIDList.ToString _
         , 4, 0 _
        )

    End Function

    ''' <summary>
    ''' The user's DisplayName goes into the message, and only the plug-in class name goes into the
    ''' detail.
    ''' </summary>
    Public Shared Function CWG074(rstrPlugInClassName As String, rzUser As User) As WeltavelError

        Return New WeltavelError( _
           "CWG074E" _
         , "User " & rzUser.DisplayName() & " is not permitted to execute plug-in '" & rstrPlugInClassName & "'." _
         , _
                      "Plug-In ClassName : " & rstrPlugInClassName _
         , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Unlike CWG068, only the class name is reported, with no path, and the exception is in the
    ''' detail.
    ''' </summary>
    Public Shared Function CWG075(rstrPlugInClassName As String, rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
           "CWG075E" _
         , "Exception occurred loading plug-in '" & rstrPlugInClassName & "'. The plug-in will not be available in this session." _
         , _
                      "Exception: " & vbCrLf & rzEx.ToString _
         , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The path goes only into the detail. CWG128 repeats it in the message as well.
    ''' </summary>
    Public Shared Function CWG076(rstrPathAndFilename As String) As WeltavelError

        Return New WeltavelError( _
           "CWG076E" _
         , "File not found" _
         , _
                      "Path\filename: " & rstrPathAndFilename _
         , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Only the SqlException's Message appears, inside the summary, so no stack trace is kept. The
    ''' detail holds the SQL text.
    ''' </summary>
    Public Shared Function CWG077(rstrSql As String, ByVal rzEx As SqlException) As WeltavelError

        Return New WeltavelError( _
              "CWG077E" _
            , "Error executing SQL: " & rzEx.Message _
            , _
                      "SQL: " & rstrSql _
            , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Wraps an exception from saving a dashboard.
    ''' </summary>
    Public Shared Function CWG078(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
            "CWG078E" _
          , "Exception occurred whilst saving dashboard" _
          , "Exception: " & rzEx.ToString _
          , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' CWG079 is for the dashboard editor and passes 12, while CWG080 is for showing the dashboard
    ''' and passes 8. Both quote the query object ID.
    ''' </summary>
    Public Shared Function CWG079(rstrQueryObjId As String) As WeltavelError

        Return New WeltavelError( _
            "CWG079E" _
          , "Error preparing dashboard. Query with object id '" & rstrQueryObjId & "' either not found or not visible to you. Will be omitted from the dashboard editor" _
          , "" _
          , 12, 0 _
        )

    End Function

    ''' <summary>
    ''' Covers a query ID that does not exist when the dashboard itself is prepared.
    ''' </summary>
    Public Shared Function CWG080(rstrQueryObjId As String) As WeltavelError

        Return New WeltavelError( _
            "CWG080E" _
          , "Error preparing dashboard. Query with object id '" & rstrQueryObjId & "' does not exist. Will be omitted from the dashboard" _
          , "" _
          , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Built like CWG077: the parser exception's Message goes into the summary and the CQL text
    ''' into the detail.
    ''' </summary>
    Public Shared Function CWG081(rstrCql As String, rzEx As CQLParserException) As WeltavelError

        Return New WeltavelError( _
            "CWG081E" _
          , "Error parsing CQL: " & rzEx.Message _
          , "CQL: " & rstrCql _
          , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Takes no exception. Only the SQL text is reported, next to the fixed advice to narrow the
    ''' query.
    ''' </summary>
    Public Shared Function CWG082(rstrSql As String) As WeltavelError

        Return New WeltavelError( _
            "CWG082E" _
          , "The volume of query results has exhausted the memory available to Weltavel. Make your query more specific so as to return less data." _
          , "SQL: " & rstrSql _
          , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' Fixed text with an empty detail, for when the reporting database is not enabled.
    ''' </summary>
    Public Shared Function CWG083() As WeltavelError

        Return New WeltavelError( _
            "CWG083E" _
          , "Reporting Database is not currently enabled. Contact your administrator." _
          , "" _
          , 8, 0 _
        )

    End Function
    ''' <summary>
    ''' Fixed text with an empty detail, for a promote that was aborted.
    ''' </summary>
    Public Shared Function CWG084() As WeltavelError

        Return New WeltavelError( _
            "CWG084E" _
          , "Unable to open item for editing. Promote aborted" _
          , "" _
          , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' The whole message is supplied by the caller, and only the detail is fixed.
    ''' </summary>
    Public Shared Function CWG085(rMsgText As String) As WeltavelError

        Return New WeltavelError( _
            "CWG085I" _
          , rMsgText _
          , "This is an automated activity that upgrades a pre-Weltavel 4.3 configuration. See the Weltavel 4.3 release note for more information" _
          , 1, 0 _
        )

    End Function

    ''' <summary>
    ''' The flag only adds a word to the message. ("F12", True) gives "A field rule was found for
    ''' version field id 'F12'...", while False gives "...for field id 'F12'...".
    ''' </summary>
    Public Shared Function CWG086(rFieldId As String, rVersion As Boolean) As WeltavelError

        Dim lstrText As String = ""

        ' The trailing space in "version " keeps the words apart, because the format string places
        ' {0} directly before "field".
        If rVersion = True Then
            lstrText = "version "
        End If

        Return New WeltavelError( _
            "CWG086I" _
          , String.Format("A field rule was found for {0}field id '{1}' but this field no longer exists in this Item Type. Rule removed", lstrText, rFieldId) _
          , "This normally indicates that a parent of this Item Type has had a field removed and is a normal cleansing activity" _
          , 1, 0 _
        )

    End Function

    ''' <summary>
    ''' Same True/False wording rule as CWG086, applied to a section override.
    ''' </summary>
    Public Shared Function CWG087(rSectionId As String, rVersion As Boolean) As WeltavelError

        Dim lstrText As String = ""

        If rVersion = True Then
            lstrText = "version "
        End If

        Return New WeltavelError( _
            "CWG087I" _
          , String.Format("A section override was found for {0}section id '{1}' but this section no longer exists in this Item Type. Override removed", lstrText, rSectionId) _
          , "This normally indicates that a parent of this Item Type has had a section removed and is a normal cleansing activity" _
          , 1, 0 _
        )

    End Function

    ''' <summary>
    ''' Same True/False wording rule as CWG086, applied to a display item override.
    ''' </summary>
    Public Shared Function CWG088(rDisplayItemId As String, rVersion As Boolean) As WeltavelError

        Dim lstrText As String = ""

        If rVersion = True Then
            lstrText = "version "
        End If

        Return New WeltavelError( _
            "CWG088I" _
          , String.Format("A display item override was found for {0}field '{1}' but this field no longer exists in this Item Type. Override removed", lstrText, rDisplayItemId) _
          , "This normally indicates that a parent of this Item Type has had a field removed and is a normal cleansing activity" _
          , 1, 0 _
        )

    End Function

    ''' <summary>
    ''' CWG089 to CWG091 are the Link versions of CWG086 to CWG088. They take no version flag, so
    ''' their wording is fixed.
    ''' </summary>
    Public Shared Function CWG089(rFieldId As String) As WeltavelError

        Return New WeltavelError( _
            "CWG089I" _
          , String.Format("A field rule was found for field id '{0}' but this field no longer exists in this Link. Rule removed", rFieldId) _
          , "This normally indicates that the 'root' Link has had a field removed and is a normal cleansing activity" _
          , 1, 0 _
        )

    End Function

    ''' <summary>
    ''' Link version of CWG087, for a section override left behind by a removed section.
    ''' </summary>
    Public Shared Function CWG090(rSectionId As String) As WeltavelError

        Return New WeltavelError( _
        "CWG090I" _
      , String.Format("A section override was found for section id '{0}' but this section no longer exists in this Link. Override removed", rSectionId) _
      , "This normally indicates that the 'root' Link has had a section removed and is a normal cleansing activity" _
      , 1, 0 _
    )

    End Function

    ''' <summary>
    ''' Link version of CWG088, for a display item override left behind by a removed field.
    ''' </summary>
    Public Shared Function CWG091(rDisplayItemId As String) As WeltavelError

        Return New WeltavelError( _
        "CWG091I" _
      , String.Format("A display item override was found for field '{0}' but this field no longer exists in this Link. Override removed", rDisplayItemId) _
      , "This normally indicates that the 'root' Link has had a field removed and is a normal cleansing activity" _
      , 1, 0 _
    )

    End Function

    ''' <summary>
    ''' A fixed informational message with fixed detail text.
    ''' </summary>
    Public Shared Function CWG092() As WeltavelError

        Return New WeltavelError( _
            "CWG092I" _
          , "First run or Weltavel version change detected - local cache will be rebuilt" _
          , "This is expected behaviour and designed to avoid errors due to incompatibility between Weltavel releases" _
          , 1, 0 _
        )

    End Function

    ''' <summary>
    ''' The limit is only reported here and never checked. A limit of 50 gives "...requiring more
    ''' than 50 calculation iterations".
    ''' </summary>
    Public Shared Function CWG093(rLimit As Integer) As WeltavelError

        Return New WeltavelError( _
            "CWG093S" _
          , "Possible circular reference detected in field rules resulting in unreliable values. Do NOT save the item. Contact your Weltavel Administrator" _
          , String.Format("Circular reference or calculated field rules have complexity requiring more than {0} calculation iterations", rLimit) _
          , 12, 0 _
        )

    End Function

    ''' <summary>
    ''' The object ID is quoted in the message and the detail is empty.
    ''' </summary>
    Public Shared Function CWG094(rObjectID As String) As WeltavelError

        Return New WeltavelError( _
            "CWG094E" _
          , String.Format("Specified Object Id '{0}' is invalid for an Item or Link object", rObjectID) _
          , "" _
          , 8, 0 _
        )

    End Function
#End Region


#Region " Errors Shared with Avalon "
    ''' <summary>
    ''' A generic catch-all wrapper that passes 20, like the other codes ending in C.
    ''' </summary>
    Public Shared Function CWG101(ByVal rzEx As Exception) As WeltavelError

        Return New WeltavelError( _
            "CWG101C", _
            "Unhandled exception occurred", _
            "Exception: " & rzEx.ToString, _
            20, 0 _
        )

    End Function

    ''' <summary>
    ''' The path appears in both message and detail. This call passes 4, while CWG076 passes 8 for a
    ''' similar case.
    ''' </summary>
    Public Shared Function CWG128(ByVal rstrPathAndFilename As String) As WeltavelError

        Return New WeltavelError( _
            "CWG128W", _
            "File not found: " & rstrPathAndFilename, _
            "Path\filename: " & rstrPathAndFilename, _
            4, 0 _
        )

    End Function

    ''' <summary>
    ''' The URL goes into the message and the detail is empty.
    ''' </summary>
    Public Shared Function CWG129(rUrl As String) As WeltavelError

        Return New WeltavelError( _
            "CWG129E", _
            "Invalid url: " & rUrl, _
            "", _
            8, 0 _
        )

    End Function

    ''' <summary>
    ''' The wording depends on whether the reference looks like an object ID or a login name.
    ''' </summary>
    Public Shared Function CWG130(rUserRef As String) As WeltavelError

        Dim lstrMsg As String = ""

        ' ToUpper makes the prefix test case-insensitive. "usr:42" gives "User object id 'usr:42'
        ' not found", while "admin" gives "Userid 'admin' not found". A reference of Nothing
        ' raises a NullReferenceException here.
        If rUserRef.ToUpper.StartsWith("USR:") Then
            lstrMsg = String.Format("User object id '{0}' not found", rUserRef)
        Else
            lstrMsg = String.Format("Userid '{0}' not found", rUserRef)
        End If

        Return New WeltavelError( _
            "CWG130E", _
            lstrMsg, _
            "", _
            8, 0 _
        )

    End Function

    ''' <summary>
    ''' The stem ID is placed in the message without quotes, and the detail is empty.
    ''' </summary>
    Public Shared Function CWG131(rstrCIStemId As String) As WeltavelError

        Return New WeltavelError( _
            "CWG131E", _
            String.Format("Item stem with Id {0} not found", rstrCIStemId), _
            "", _
            8, 0 _
        )

    End Function

    ''' <summary>
    ''' The enum's ToString gives the member name. The connection string is copied as given,
    ''' followed on the next line by the exception's short type name and its full ToString.
    ''' </summary>
    Public Shared Function CWG160(rzDataSourceType As ExternalDataSource.DataSourceType _
                                  , ByVal rstrConnString As String _
                                  , ByVal rzEx As Exception _
                                  ) As WeltavelError

        Return New WeltavelError( _
            "CWG160E" _
            , "Error connecting to external data source" _
            , "DB Type: " & rzDataSourceType.ToString & ", Connection String: " & rstrConnString & vbCrLf & rzEx.GetType.Name & ": " & rzEx.ToString _
            , 8, 0 _
        )

    End Function

    ''' <summary>
    ''' rzEx is declared ByRef but is only read here, so the caller's variable is left unchanged.
    ''' </summary>
    Public Shared Function CWG265(ByVal rstrSql As String _
                                  , ByVal rstrConnString As String _
                                  , ByRef rzEx As Exception _
                                  ) As WeltavelError

        Return New WeltavelError( _
            "CWG265S", _
            "Database call failed querying External Data Source", _
            "Connection String: " & rstrConnString & vbCrLf & "Sql: """ & rstrSql & """" & vbCrLf & _
                    "Exception: " & rzEx.ToString, _
            12, 0 _
        )

    End Function

    ''' <summary>
    ''' The directory path appears only in the detail.
    ''' </summary>
    Public Shared Function CWG270(rstrPlugInDir As String) As WeltavelError

        Return New WeltavelError( _
            "CWG270E", _
            "The local plug-in directory does not exist", _
            "Plug-in Directory does not exist: " & rstrPlugInDir, _
            8, 0 _
        )

    End Function

    ''' <summary>
    ''' The command goes into the message and the raw request data into the detail, each inserted by
    ''' String.Format.
    ''' </summary>
    Public Shared Function CWG700(rCmd As String, rReqData As String) As WeltavelError

        Return New WeltavelError( _
            "CWG700E", _
            String.Format("Unrecognised command {0} found in URL. Ignoring", rCmd), _
            String.Format("Request data from URL: {0}", rReqData), _
            8, 0 _
        )

    End Function
#End Region
End Class
