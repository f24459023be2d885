' Part of the stand-in for the Weltavel servers and their client library: errors and result codes.
Imports System.Collections.Generic
Imports System.IO

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' One error or warning message. The last letter of the MessageID is the severity (I, W, E, S, C)
    ''' and RC is the result code the message stands for (0 ok, 1-4 warning, above 4 failure).
    ''' </summary>
    Public Class WeltavelError

        Public Const RC_OK As Integer = 0
        Public Const RC_Warning As Integer = 4
        Public Const RC_Error As Integer = 8

        ''' <summary>
        ''' Result levels compared with call results: above None is any message, above Moderate a failure.
        ''' </summary>
        Public Enum ErrorLevel
            None = 0
            Moderate = 4
        End Enum

        Private mstrMessageID As String = ""
        Private mstrMessageText As String = ""
        Private mstrDiagnostics As String = ""
        Private mintRC As Integer
        Private mintReason As Integer
        Private mstrClassName As String = ""
        Private mstrMethodName As String = ""
        Private mdtCreated As Date = Date.Now
        Private mstrMachine As String = Environment.MachineName

        ''' <summary>
        ''' Needed by the derived message builders of the web client; the message is empty.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal rstrMessageID As String, ByVal rstrMessageText As String, ByVal rstrDiagnostics As String, ByVal rintRC As Integer, ByVal rintReason As Integer)
            mstrMessageID = rstrMessageID
            mstrMessageText = rstrMessageText
            mstrDiagnostics = rstrDiagnostics
            mintRC = rintRC
            mintReason = rintReason
            ' The origin is the first caller outside this class and the web client's message builders.
            Dim lzTrace As New System.Diagnostics.StackTrace(1, False)
            For Each lzFrame As System.Diagnostics.StackFrame In lzTrace.GetFrames
                Dim lzMethod = lzFrame.GetMethod
                If lzMethod Is Nothing OrElse lzMethod.DeclaringType Is Nothing Then Continue For
                If GetType(WeltavelError).IsAssignableFrom(lzMethod.DeclaringType) Then Continue For
                mstrClassName = lzMethod.DeclaringType.FullName
                mstrMethodName = lzMethod.Name
                Exit For
            Next
        End Sub

        Public ReadOnly Property MessageID As String
            Get
                Return mstrMessageID
            End Get
        End Property

        Public ReadOnly Property MessageText As String
            Get
                Return mstrMessageText
            End Get
        End Property

        Public ReadOnly Property Diagnostics As String
            Get
                Return mstrDiagnostics
            End Get
        End Property

        Public ReadOnly Property RC As Integer
            Get
                Return mintRC
            End Get
        End Property

        Public ReadOnly Property Reason As Integer
            Get
                Return mintReason
            End Get
        End Property

        Public ReadOnly Property ClassName As String
            Get
                Return mstrClassName
            End Get
        End Property

        Public ReadOnly Property MethodName As String
            Get
                Return mstrMethodName
            End Get
        End Property

        Public ReadOnly Property CreatedOnMachine As String
            Get
                Return mstrMachine
            End Get
        End Property

        Public Function CreatedDateTimeToString() As String
            Return mdtCreated.ToString("yyyy-MM-dd HH:mm:ss")
        End Function

        Public Overrides Function ToString() As String
            Return ToString(False, False)
        End Function

        ''' <summary>
        ''' "ID: text", then the diagnostics and the origin (class, method, machine, time) on lines below when asked.
        ''' </summary>
        Public Overloads Function ToString(ByVal rblnIncludeDiagnostics As Boolean, ByVal rblnIncludeOrigin As Boolean) As String
            Dim lzText As New System.Text.StringBuilder
            lzText.Append(mstrMessageID & ": " & mstrMessageText)
            If rblnIncludeDiagnostics AndAlso mstrDiagnostics <> "" Then lzText.Append(vbCrLf & mstrDiagnostics)
            If rblnIncludeOrigin Then
                lzText.Append(vbCrLf & "RC: " & mintRC & ", Reason: " & mintReason)
                lzText.Append(vbCrLf & "Origin: " & mstrClassName & "." & mstrMethodName & " on " & mstrMachine & " at " & CreatedDateTimeToString())
            End If
            Return lzText.ToString
        End Function

#Region " Client library messages "

        ''' <summary>
        ''' Wraps an unexpected exception.
        ''' </summary>
        Public Shared Function CIM001(ByVal rzEx As Exception) As WeltavelError
            Return New WeltavelError("CIM001S", "Unexpected error: " & rzEx.Message, rzEx.ToString, 12, 0)
        End Function

        Public Shared Function CIM104(ByVal rstrFilePath As String, ByVal rstrKey As String) As WeltavelError
            Return New WeltavelError("CIM104W", "Settings value could not be loaded", "File: " & rstrFilePath & vbCrLf & "Key: " & rstrKey, 4, 0)
        End Function

        Public Shared Function CIM106(ByVal rstrFilePath As String) As WeltavelError
            Return New WeltavelError("CIM106W", "Settings file could not be loaded", "File: " & rstrFilePath, 4, 0)
        End Function

        Public Shared Function CIM107(ByVal rstrFilePath As String, ByVal rzEx As IOException) As WeltavelError
            Return New WeltavelError("CIM107E", "Settings file could not be saved", "File: " & rstrFilePath & vbCrLf & "Exception: " & rzEx.ToString, 8, 0)
        End Function

#End Region

#Region " Server messages (stand-in) "

        ''' <summary>
        ''' The session is not connected or not logged on.
        ''' </summary>
        Friend Shared Function CIS001(ByVal rstrWhat As String) As WeltavelError
            Return New WeltavelError("CIS001E", "Not connected to the Weltavel servers", rstrWhat, 8, 1)
        End Function

        ''' <summary>
        ''' Logon refused: unknown user, wrong password, disabled user or unknown database.
        ''' </summary>
        Friend Shared Function CIS002(ByVal rstrText As String, ByVal rstrDiagnostics As String) As WeltavelError
            Return New WeltavelError("CIS002E", rstrText, rstrDiagnostics, 8, 2)
        End Function

        ''' <summary>
        ''' The object does not exist (callers test the MessageID "CIS003E").
        ''' </summary>
        Friend Shared Function CIS003(ByVal rstrObjectID As String) As WeltavelError
            Return New WeltavelError("CIS003E", "Object not found: " & rstrObjectID, "Object ID: " & rstrObjectID, 8, 3)
        End Function

        ''' <summary>
        ''' The user may not do this.
        ''' </summary>
        Friend Shared Function CIS004(ByVal rstrText As String, ByVal rstrObjectID As String) As WeltavelError
            Return New WeltavelError("CIS004E", rstrText, "Object ID: " & rstrObjectID, 8, 4)
        End Function

        ''' <summary>
        ''' The data sent is not valid (field values, links, statuses).
        ''' </summary>
        Friend Shared Function CIS005(ByVal rstrText As String, ByVal rstrDiagnostics As String) As WeltavelError
            Return New WeltavelError("CIS005E", rstrText, rstrDiagnostics, 8, 5)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' The errors of one call; RC is the highest RC of the errors added.
    ''' </summary>
    Public Class ErrorInfo

        Private mzErrors As New WeltavelErrorCollection

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Appends the error and returns the overall RC after it.
        ''' </summary>
        Public Function AddError(ByVal rzError As WeltavelError) As Integer
            mzErrors.Add(rzError)
            Return RC
        End Function

        Public ReadOnly Property Errors As WeltavelErrorCollection
            Get
                Return mzErrors
            End Get
        End Property

        Public ReadOnly Property RC As Integer
            Get
                Dim lintRC As Integer = 0
                For Each lzError As WeltavelError In mzErrors
                    lintRC = Math.Max(lintRC, lzError.RC)
                Next
                Return lintRC
            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim lzText As New System.Text.StringBuilder
            For Each lzError As WeltavelError In mzErrors
                If lzText.Length > 0 Then lzText.Append(vbCrLf)
                lzText.Append(lzError.ToString(True, False))
            Next
            Return lzText.ToString
        End Function

    End Class

    ''' <summary>
    ''' The errors of an ErrorInfo, 0-based.
    ''' </summary>
    Public Class WeltavelErrorCollection
        Inherits ListCollectionBase(Of WeltavelError)

        Friend Sub Add(ByVal rzError As WeltavelError)
            mzList.Add(rzError)
        End Sub

        Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As WeltavelError
            Get
                Return mzList(rintIndex)
            End Get
        End Property

        ''' <summary>
        ''' The error added last, Nothing when there is none.
        ''' </summary>
        Public Function GetLastError() As WeltavelError
            If mzList.Count = 0 Then Return Nothing
            Return mzList(mzList.Count - 1)
        End Function

    End Class

    ''' <summary>
    ''' Thrown where a Select Case meets an enum value it does not handle.
    ''' </summary>
    Public Class UnexpectedEnumValueException(Of T)
        Inherits Exception

        Public Sub New(ByVal rValue As T)
            MyBase.New("Unexpected value " & rValue.ToString & " of " & GetType(T).Name)
        End Sub

    End Class

    ''' <summary>
    ''' Result code levels.
    ''' </summary>
    Public Enum RCEnum
        Success = 0
        WARNING = 4
    End Enum

    ''' <summary>
    ''' Result code constants: above Ok_WithMinorErrors is a failure.
    ''' </summary>
    Public Enum ErrorCodes
        Ok_WithMinorErrors = 4
    End Enum

    ''' <summary>
    ''' Results of plug-in hooks: NotComplete lets the action go on, GeneralCancel and above stop it.
    ''' </summary>
    Public Enum ReturnStatus
        NotComplete = 0
        GeneralCancel = 8
    End Enum

End Namespace
