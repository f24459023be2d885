''' <summary>
''' Defines an abstract plug-in base, one abstract kind per extension point, and shared factories
''' for plug-in error objects. Every plug-in reports its runtime type name through Classname, which
''' PlugInList matches on. PlugInType and PlugInTypeShort map an instance to its kind by testing the
''' derived classes in turn. Each kind declares its own Execute signature: the Pre-Create,
''' Pre-Update and Pre-Delete kinds return an Integer and take a ReasonInfo, while the matching Post
''' kinds are Subs. The ItemDisplay, Standard and ObjectAction kinds also declare an IsSupporting
''' check that takes a user and privileges.
''' </summary>
Public MustInherit Class WeltavelWebPlugIn
    Private mBrowserWindow As Wasp.WebBrowserWindow

#Region "Interface routines - must be implemented in sub-classes"
    ''' <summary>
    ''' Required at base level of every plug-in, while each kind adds its own abstract members.
    ''' </summary>
    Public MustOverride Function GetDescription() As String
#End Region

    ''' <summary>
    ''' Plug-ins that do not override this return an empty string.
    ''' </summary>
    Public Overridable Function GetMaskMessage() As String
        Return ""
    End Function

    ''' <summary>
    ''' GetType returns the runtime type, so a subclass reports its own namespace-qualified name,
    ''' such as "MyNs.ReportPlugIn", and not WeltavelWebPlugIn.
    ''' </summary>
    Public ReadOnly Property Classname() As String
      Get
        Return Me.GetType.FullName.ToString
      End Get
    End Property

    Public ReadOnly Property PlugInType() As String
        Get
            ' Select Case True takes the first case that is true. Each specific kind must
            ' therefore be tested before the WeltavelWebPlugIn case, which matches every instance. A
            ' new plug-in kind needs a case added above it, otherwise it reports the base name.
            Select Case True
                Case TypeOf Me Is WeltavelWebPlugInStandard
                    Return "WeltavelWebPlugInStandard"
                Case TypeOf Me Is WeltavelWebPlugInObjectAction
                    Return "WeltavelWebPlugInObjectAction"
                Case TypeOf Me Is WeltavelWebPlugInItemDisplay
                    Return "WeltavelWebPlugInItemDisplay"
                Case TypeOf Me Is WeltavelWebPlugInValidLinkAddItemsListAllowed
                    Return "WeltavelWebPlugInValidLinkAddItemsListAllowed"
                Case TypeOf Me Is WeltavelWebPlugInCustomAction
                    Return "WeltavelWebPlugInCustomAction"

                Case TypeOf Me Is WeltavelWebPlugInPreCreate
                    Return "WeltavelWebPlugInPreCreate"
                Case TypeOf Me Is WeltavelWebPlugInPostCreate
                    Return "WeltavelWebPlugInPostCreate"
                Case TypeOf Me Is WeltavelWebPlugInPreUpdate
                    Return "WeltavelWebPlugInPreUpdate"
                Case TypeOf Me Is WeltavelWebPlugInPostUpdate
                    Return "WeltavelWebPlugInPostUpdate"
                Case TypeOf Me Is WeltavelWebPlugInPreDelete
                    Return "WeltavelWebPlugInPreDelete"
                Case TypeOf Me Is WeltavelWebPlugInPostDelete
                    Return "WeltavelWebPlugInPostDelete"

                ' Reached only by an instance whose class derives from none of the kinds tested
                ' above.
                Case TypeOf Me Is WeltavelWebPlugIn
                    Return "WeltavelWebPlugIn"
                Case Else
                    Return "Invalid Plugin Type"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Gives the display label that goes with PlugInType and tests the kinds in the same order.
    ''' Keep both Select blocks matching when a kind is added, or the two properties disagree.
    ''' </summary>
    Public ReadOnly Property PlugInTypeShort() As String
        Get
            Select Case True
                Case TypeOf Me Is WeltavelWebPlugInStandard
                    Return "Standard"
                Case TypeOf Me Is WeltavelWebPlugInObjectAction
                    Return "Object Action"
                Case TypeOf Me Is WeltavelWebPlugInItemDisplay
                    Return "Item Display Form Factory"
                Case TypeOf Me Is WeltavelWebPlugInValidLinkAddItemsListAllowed
                    Return "ValidLink AddItems ListAllowed"
                Case TypeOf Me Is WeltavelWebPlugInCustomAction
                    Return "Custom Action"

                Case TypeOf Me Is WeltavelWebPlugInPreCreate
                    Return "Item Pre-Create"
                Case TypeOf Me Is WeltavelWebPlugInPostCreate
                    Return "Item Post-Create"
                Case TypeOf Me Is WeltavelWebPlugInPreUpdate
                    Return "Item Pre-Update"
                Case TypeOf Me Is WeltavelWebPlugInPostUpdate
                    Return "Item Post-Update"
                Case TypeOf Me Is WeltavelWebPlugInPreDelete
                    Return "Item Pre-Delete"
                Case TypeOf Me Is WeltavelWebPlugInPostDelete
                    Return "Item Post-Delete"

                Case TypeOf Me Is WeltavelWebPlugIn
                    ' This base label differs from the base class name that PlugInType returns.
                    Return "WeltavelPlugInBase"
                Case Else
                    Return "Unknown Plugin Type"
            End Select
        End Get
    End Property

End Class

''' <summary>
''' Builds the form that shows a LiveObject in a DisplayMode. IsSupporting decides from the user,
''' privileges, object and mode whether the plug-in applies, and GetNewForm creates the form for a
''' browser window.
''' </summary>
Public MustInherit Class WeltavelWebPlugInItemDisplay
    Inherits WeltavelWebPlugIn

#Region "Interface routines - must be implemented in sub-classes"
    Public MustOverride Function GetNewForm(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rzObject As Weltavel.Common.LiveObject, ByVal reMode As DisplayMode) As UserControl_ItemDisplayBase
    Public MustOverride Function IsSupporting(ByVal rzUser As Weltavel.Common.User, ByVal rzPrivileges As Weltavel.Common.MemberPrivileges,
                                              ByVal rzObject As Weltavel.Common.LiveObject, ByVal reMode As DisplayMode) As Boolean
#End Region

End Class

''' <summary>
''' Not tied to any object: Category and ToolTipText describe it, IsSupporting checks only user and
''' privileges, and Execute gets only the browser window.
''' </summary>
Public MustInherit Class WeltavelWebPlugInStandard
    Inherits WeltavelWebPlugIn

#Region "Interface routines - must be implemented in sub-classes"
    Public MustOverride ReadOnly Property Category() As String
    Public MustOverride Function ToolTipText() As String

    Public MustOverride Function Execute(ByVal rBrowserWindow As Wasp.WebBrowserWindow) As Integer
    Public MustOverride Function IsSupporting(ByVal rzUser As Weltavel.Common.User, ByVal rzPrivileges As Weltavel.Common.MemberPrivileges) As Boolean
#End Region

End Class

Public MustInherit Class WeltavelWebPlugInObjectAction
    Inherits WeltavelWebPlugIn

#Region "Interface routines - must be implemented in sub-classes"
    ''' <summary>
    ''' Acts on a set of objects. Compare WeltavelWebPlugInCustomAction, which receives a single
    ''' object.
    ''' </summary>
    Public MustOverride Function Execute(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rzWeltavelObjects As Weltavel.Common.WeltavelObjects) As Integer
    ''' <summary>
    ''' Receives the same object set as Execute, so support can depend on the whole selection and
    ''' not only on the user.
    ''' </summary>
    Public MustOverride Function IsSupporting(ByVal rzUser As Weltavel.Common.User, ByVal rzPrivileges As Weltavel.Common.MemberPrivileges, ByVal rzWeltavelObjects As Weltavel.Common.WeltavelObjects) As Boolean
#End Region

End Class

''' <summary>
''' Declares no IsSupporting, unlike the ObjectAction kind, and its Execute receives one
''' WeltavelObject.
''' </summary>
Public MustInherit Class WeltavelWebPlugInCustomAction
    Inherits WeltavelWebPlugIn

#Region "Interface routines - must be implemented in sub-classes"
    Public MustOverride Function Execute(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rzWeltavelObject As Weltavel.Common.WeltavelObject) As Integer
#End Region

End Class

Public MustInherit Class WeltavelWebPlugInValidLinkAddItemsListAllowed
    Inherits WeltavelWebPlugIn

    ''' <summary>
    ''' NoPlugIn is 0, the default value of the enum type, so an unassigned status variable reads as
    ''' NoPlugIn.
    ''' </summary>
    Public Enum PluginReturnStatus As Integer   ' Used in ValidLinkAddItemsListAllowed Plug-Ins
        NoPlugIn = 0
        Completed_OK = 1
        NotComplete_Exit = 2
        NotComplete_UseSimpleQuery = 3
        NotComplete_UseList = 4
    End Enum

#Region "Interface routines - must be implemented in sub-classes"
    ''' <summary>
    ''' The target collection is passed ByRef, so the plug-in may replace the collection object
    ''' itself and not only its contents. The returned status reports how far it got.
    ''' </summary>
    Public MustOverride Function Execute(ByVal rzCIObject As Weltavel.Common.CIObject,
                                         ByVal rzTargetItemsValidTypeCriteria As Common.ValidTypeCriteria,
                                         ByRef rzPotentialTargetItems_CIObjects As Weltavel.Common.LiveObjects) As PluginReturnStatus
#End Region

End Class

''' <summary>
''' Receives the item being created and a ReasonInfo, and returns an Integer, unlike PostCreate,
''' whose Execute is a Sub.
''' </summary>
Public MustInherit Class WeltavelWebPlugInPreCreate
    Inherits WeltavelWebPlugIn

#Region "Interface routines - must be implemented in sub-classes"
    Public MustOverride Function Execute(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rzNewItem As Common.CIObject, ByVal rzReason As Common.ReasonInfo) As Integer
#End Region

End Class

''' <summary>
''' Gets the new item but returns no value, so it cannot hand back a result code.
''' </summary>
Public MustInherit Class WeltavelWebPlugInPostCreate
    Inherits WeltavelWebPlugIn

#Region "Interface routines - must be implemented in sub-classes"
    Public MustOverride Sub Execute(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rzNewItem As Common.CIObject)
#End Region

End Class

''' <summary>
''' Has the same shape as PreCreate, with the updated item in place of the new one.
''' </summary>
Public MustInherit Class WeltavelWebPlugInPreUpdate
    Inherits WeltavelWebPlugIn

#Region "Interface routines - must be implemented in sub-classes"
    Public MustOverride Function Execute(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rzUpdatedItem As Common.CIObject, ByVal rzReason As Common.ReasonInfo) As Integer
#End Region

End Class

Public MustInherit Class WeltavelWebPlugInPostUpdate
    Inherits WeltavelWebPlugIn

#Region "Interface routines - must be implemented in sub-classes"
    Public MustOverride Sub Execute(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rzUpdatedItem As Common.CIObject)
#End Region

End Class

''' <summary>
''' Receives only the item ID as a String, not a CIObject as the create and update hooks do.
''' </summary>
Public MustInherit Class WeltavelWebPlugInPreDelete
    Inherits WeltavelWebPlugIn

#Region "Interface routines - must be implemented in sub-classes"
    Public MustOverride Function Execute(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrItemIDToDelete As String, ByVal rzReason As Common.ReasonInfo) As Integer
#End Region

End Class

Public MustInherit Class WeltavelWebPlugInPostDelete
    Inherits WeltavelWebPlugIn

#Region "Interface routines - must be implemented in sub-classes"
    Public MustOverride Sub Execute(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrDeletedItemID As String)
#End Region

End Class

''' <summary>
''' Holds only shared factory functions. Each returns a Common.WeltavelError whose ID is a code such
''' as CIP003 followed by a severity letter.
''' </summary>
Public Class WeltavelWebPlugInError
    Inherits Common.WeltavelError

#Region "Constructors"
    ''' <summary>
    ''' Picks the severity letter from rintRC: below 4 gives I, 4 to 7 gives W, 8 to 11 gives E, 12
    ''' to 19 gives S, and 20 or more gives C. For example, rintRC 10 gives "CIP001E", and a
    ''' negative code gives "CIP001I".
    ''' </summary>
    Shared Function CIP001(ByVal rstrMsgText As String, ByVal rstrDiagInfo As String, ByVal rintRC As Integer, ByVal rintReason As Integer) As Common.WeltavelError
        Dim strSevChar As String = ""

        If rintRC < 4 Then
            strSevChar = "I"
        ElseIf rintRC < 8 Then
            strSevChar = "W"
        ElseIf rintRC < 12 Then
            strSevChar = "E"
        ElseIf rintRC < 20 Then
            strSevChar = "S"
        Else
            strSevChar = "C"
        End If

        Return New Common.WeltavelError("CIP001" & strSevChar, rstrMsgText, rstrDiagInfo, rintRC, rintReason)
    End Function

    ''' <summary>
    ''' The fixed return code 20 agrees with the C suffix under the CIP001 thresholds. rzEx.ToString
    ''' puts the exception type, message and stack trace in the diagnostic text.
    ''' </summary>
    Shared Function CIP002(ByVal rstrFilePath As String, ByRef rzEx As System.Exception) As Common.WeltavelError
        Return New Common.WeltavelError("CIP002C", "Unhandled exception occurred whilst loading Plug-Ins from " & rstrFilePath,
                                                    "Exception: " & rzEx.ToString, 20, 0)
    End Function

    ''' <summary>
    ''' Return code 12 matches the S suffix, and CIP003 to CIP006 all use it.
    ''' </summary>
    Shared Function CIP003(ByVal rstrFilePath As String) As Common.WeltavelError
        Return New Common.WeltavelError("CIP003S", "Report template not found",
                                                    "Template file path: " & rstrFilePath, 12, 0)
    End Function

    ''' <summary>
    ''' Puts the full exception text on a new line after the file path.
    ''' </summary>
    Shared Function CIP004(ByVal rstrFilePath As String, ByRef rzEx As System.IO.IOException) As Common.WeltavelError
        Return New Common.WeltavelError("CIP004S", "IO Exception thrown whilst attempting to read report template",
                                                    "Template file path: " & rstrFilePath & vbCrLf & "Exception: " & rzEx.ToString, 12, 0)
    End Function

    Shared Function CIP005(ByVal rstrFilePath As String, ByRef rzEx As System.IO.IOException) As Common.WeltavelError
        Return New Common.WeltavelError("CIP005S", "IO Exception thrown whilst attempting to write temporary report file",
                                                    "File path: " & rstrFilePath & vbCrLf & "Exception: " & rzEx.ToString, 12, 0)
    End Function

    ''' <summary>
    ''' Takes a message string rather than an exception, so only that text goes into the
    ''' diagnostics.
    ''' </summary>
    Shared Function CIP006(ByVal rstrFilePath As String, ByVal rstrFileViewerMsg As String) As Common.WeltavelError
        Return New Common.WeltavelError("CIP006S", "Error starting file viewer",
                                                    "File path: " & rstrFilePath & vbCrLf & "Error: " & rstrFileViewerMsg, 12, 0)
    End Function

#End Region

End Class
