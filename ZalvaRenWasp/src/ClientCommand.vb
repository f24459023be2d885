''' <summary>
''' One instruction for the browser script, returned in the NotifyEvent reply:
''' create (Name = client type), set (Name = property, Value = JSON value), call (Name = method,
''' Value = JSON array of arguments) or remove. Id "" addresses the window itself.
''' </summary>
<DataContract>
Public Class ClientCommand

    ''' <summary>
    ''' create | set | call | remove
    ''' </summary>
    <DataMember(Name:="c")>
    Public Property Cmd As String

    ''' <summary>
    ''' Component id; "" = the window itself.
    ''' </summary>
    <DataMember(Name:="id")>
    Public Property Id As String

    ''' <summary>
    ''' create: client type; set: property name; call: method name.
    ''' </summary>
    <DataMember(Name:="n")>
    Public Property Name As String

    ''' <summary>
    ''' JSON text: set gives the value, call the array of arguments, create and remove "null".
    ''' </summary>
    <DataMember(Name:="v")>
    Public Property Value As String

    ''' <summary>
    ''' Creates a command for the browser.
    ''' </summary>
    Public Sub New(rCmd As String, rId As String, rName As String, rValue As String)
        Cmd = rCmd
        Id = rId
        Name = rName
        Value = rValue
    End Sub

End Class
