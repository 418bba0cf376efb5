' A stand-in for QuickBooks and its SDK (QBFC 10). QuickBooks is a host program and is not rebuilt:
' this answers the program's queries from the company file named by the environment variable
' QBFC_COMPANY_FILE, an XML file whose root holds the records (ClassRet, CustomerRet, InvoiceRet ...),
' each child element named like the interface member that reads it. One class, QBObject, serves
' every interface of Interfaces.vb by member name.
Namespace Interop.QBFC10

    Public Enum ENOpenMode
        omSingleUser
        omMultiUser
        omDontCare
    End Enum

    Public Enum ENRqOnError
        roeStop = 0
        roeContinue = 1
        roeRollback = 2
    End Enum

    Public Enum ENActiveStatus
        asActiveOnly
        asInactiveOnly
        asAll
    End Enum

    Partial Public Interface IMsgSetRequest
        ReadOnly Property Attributes As IAttributes
        Sub ClearRequests()
    End Interface

    Public Interface IAttributes
        Property OnError As ENRqOnError
    End Interface

    Public Interface IMsgSetResponse
        ReadOnly Property ResponseList As IResponseList
    End Interface

    Public Interface IResponseList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IResponse
    End Interface

    Public Interface IResponse
        ReadOnly Property StatusCode As Integer
        ReadOnly Property StatusMessage As String
        ReadOnly Property StatusSeverity As String
        ReadOnly Property Type As IResponseType
        ''' <summary>The list of records (cast it to the query's list interface), or Nothing.</summary>
        ReadOnly Property Detail As Object
    End Interface

    Public Interface IResponseType
        Function GetValue() As ENResponseType
    End Interface

    ''' <summary>
    ''' A value of a record or a request: GetValue gives the text as T.
    ''' </summary>
    Public Interface IQBValue(Of T)
        Function GetValue() As T
        Sub SetValue(value As T)
        Function GetAsString() As String
        Function IsEmpty() As Boolean
    End Interface

    ''' <summary>
    ''' A duration, written like PT2H30M0S.
    ''' </summary>
    Public Interface IQBDuration
        Sub GetValue(ByRef hours As Integer, ByRef minutes As Integer, ByRef seconds As Integer, ByRef isNegative As Boolean)
    End Interface

    ''' <summary>
    ''' A list of texts that a request fills (OwnerIDList).
    ''' </summary>
    Public Interface IQBStringList
        Sub Add(value As String)
    End Interface

    Friend Interface IQBObject
    End Interface

    ''' <summary>
    ''' The connection to QuickBooks. OpenConnection fails, as when QuickBooks is not running,
    ''' unless QBFC_COMPANY_FILE names an existing file; BeginSession opens that file (or the file
    ''' named) and DoRequests answers each request appended to the message set from it.
    ''' </summary>
    Public Class QBSessionManager
        Private connected As Boolean
        Private company As XElement

        Public Function CreateMsgSetRequest(country As String, majorVersion As Short, minorVersion As Short) As IMsgSetRequest
            If country <> "US" AndAlso country <> "CA" AndAlso country <> "UK" Then Throw New ArgumentException("Unknown QuickBooks country: " & country)
            Return DirectCast(QBObject.Create(GetType(IMsgSetRequest), New XElement("MsgSetRequest"), True), IMsgSetRequest)
        End Function

        Public Sub OpenConnection(appID As String, appName As String)
            Dim file = Environment.GetEnvironmentVariable("QBFC_COMPANY_FILE")
            If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then Throw New InvalidOperationException("Could not start QuickBooks: QuickBooks is not running or no company file is open.")
            connected = True
        End Sub

        Public Sub BeginSession(qbFile As String, openMode As ENOpenMode)
            If Not connected Then Throw New InvalidOperationException("BeginSession was called before OpenConnection.")
            company = XDocument.Load(If(qbFile = "", Environment.GetEnvironmentVariable("QBFC_COMPANY_FILE"), qbFile)).Root
        End Sub

        Public Function DoRequests(request As IMsgSetRequest) As IMsgSetResponse
            If company Is Nothing Then Throw New InvalidOperationException("DoRequests was called outside a session.")
            Dim list As New XElement("ResponseList")
            For Each rq In QBObject.ElementOf(request).Elements().Where(Function(e) e.Name.LocalName.EndsWith("QueryRq"))
                list.Add(Answer(rq))
            Next
            Return DirectCast(QBObject.Create(GetType(IMsgSetResponse), New XElement("MsgSetResponse", list), False), IMsgSetResponse)
        End Function

        Public Sub EndSession()
            company = Nothing
        End Sub

        Public Sub CloseConnection()
            company = Nothing
            connected = False
        End Sub

        ''' <summary>
        ''' The records of one query (XxxQueryRq reads the records XxxRet, or the records named
        ''' after the members of IORXxxRet), kept by the request's date range, ActiveStatus and
        ''' OwnerIDList.
        ''' </summary>
        Private Function Answer(rq As XElement) As XElement
            Dim kind = rq.Name.LocalName.Substring(0, rq.Name.LocalName.Length - "QueryRq".Length)
            Dim orType = GetType(IMsgSetRequest).Assembly.GetType("Interop.QBFC10.IOR" & kind & "Ret")
            Dim names = If(orType Is Nothing, {kind & "Ret"}, orType.GetProperties().Select(Function(p) p.Name).ToArray())
            Dim setting = Function(name As String) rq.Descendants(name).Select(Function(e) e.Value).FirstOrDefault()
            Dim fromDate = setting("FromTxnDate"), toDate = setting("ToTxnDate")
            Dim status = If(setting("ActiveStatus"), "asActiveOnly")
            Dim customFields = rq.Descendants("OwnerIDList").Elements().Any(Function(e) e.Value = "0")
            Dim detail As New XElement("Detail")
            For Each rec In company.Elements().Where(Function(e) names.Contains(e.Name.LocalName))
                Dim txnDate = rec.Element("TxnDate")
                If fromDate IsNot Nothing AndAlso (txnDate Is Nothing OrElse CDate(txnDate.Value).Date < CDate(fromDate)) Then Continue For
                If toDate IsNot Nothing AndAlso (txnDate Is Nothing OrElse CDate(txnDate.Value).Date > CDate(toDate)) Then Continue For
                Dim active = Not String.Equals(rec.Element("IsActive")?.Value, "false", StringComparison.OrdinalIgnoreCase)
                If (status = "asActiveOnly" AndAlso Not active) OrElse (status = "asInactiveOnly" AndAlso active) Then Continue For
                Dim copy As New XElement(rec)
                If Not customFields Then copy.Descendants("DataExtRetList").Remove()
                detail.Add(copy)
            Next
            Dim found = detail.HasElements
            Return New XElement("Response",
                New XElement("StatusCode", If(found, 0, 1)),
                New XElement("StatusMessage", If(found, "Status OK", "A query request did not find a matching object in QuickBooks")),
                New XElement("StatusSeverity", "Info"),
                New XElement("Type", "rt" & kind & "QueryRs"),
                If(found, detail, Nothing))
        End Function
    End Class

    Public Class QBSessionManagerClass
        Inherits QBSessionManager
    End Class

    ''' <summary>
    ''' Serves any interface over an XML element by member name: a property reads the child element
    ''' of its name (absent: Nothing), a list (Count, GetAt) its child elements in order, a value
    ''' (GetValue, GetAsString, IsEmpty) its text. An OR type read from a list holds the item as its
    ''' one member. A request is writable: reading a member makes its element, SetValue and Add fill
    ''' it, AppendXxxQueryRq adds an element XxxQueryRq.
    ''' </summary>
    Friend Class QBObject
        Inherits RealProxy
        Implements IRemotingTypeInfo

        Private ReadOnly node As XElement
        Private ReadOnly writable As Boolean

        Private Sub New(type As Type, node As XElement, writable As Boolean)
            MyBase.New(type)
            Me.node = node
            Me.writable = writable
        End Sub

        Friend Shared Function Create(type As Type, node As XElement, writable As Boolean) As Object
            Return New QBObject(If(type.IsInterface, type, GetType(IQBObject)), node, writable).GetTransparentProxy()
        End Function

        Friend Shared Function ElementOf(obj As Object) As XElement
            Return DirectCast(RemotingServices.GetRealProxy(obj), QBObject).node
        End Function

        Public Property TypeName As String Implements IRemotingTypeInfo.TypeName

        Public Function CanCastTo(fromType As Type, o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
            Return True
        End Function

        Public Overrides Function Invoke(msg As IMessage) As IMessage
            Dim callMsg = DirectCast(msg, IMethodCallMessage)
            Dim method = DirectCast(callMsg.MethodBase, MethodInfo)
            Dim args = callMsg.Args
            Dim name = method.Name
            Dim result As Object = Nothing
            If method.DeclaringType Is GetType(Object) Then
                result = method.Invoke(Me, args)
            ElseIf name = "get_Count" Then
                result = node.Elements().Count()
            ElseIf name.StartsWith("get_") Then
                result = Member(name.Substring(4), method.ReturnType)
            ElseIf name.StartsWith("set_") Then
                Child(name.Substring(4)).Value = Text(args(0))
            ElseIf name.StartsWith("Append") Then
                Dim rq As New XElement(name.Substring(6))
                node.Add(rq)
                result = Create(method.ReturnType, rq, True)
            Else
                Select Case name
                    Case "GetAt" : result = Item(node.Elements()(CInt(args(0))), method.ReturnType)
                    Case "GetAsString" : result = node.Value
                    Case "IsEmpty" : result = node.Value = ""
                    Case "SetValue" : node.Value = Text(args(0))
                    Case "Add" : node.Add(New XElement("Item", Text(args(0))))
                    Case "ClearRequests" : node.Elements().Where(Function(e) e.Name.LocalName.EndsWith("QueryRq")).Remove()
                    Case "GetValue"
                        If args.Length = 0 Then
                            result = Convert(node.Value, method.ReturnType)
                        Else
                            args = Duration(node.Value)
                        End If
                    Case Else : Throw New NotSupportedException(method.DeclaringType.Name & "." & name)
                End Select
            End If
            Return New ReturnMessage(result, args, args.Length, callMsg.LogicalCallContext, callMsg)
        End Function

        Private Function Member(name As String, type As Type) As Object
            Dim child = If(writable, Me.Child(name), node.Element(name))
            If child Is Nothing Then Return Nothing
            If type.IsInterface OrElse type Is GetType(Object) Then Return Create(type, child, writable)
            Return Convert(child.Value, type)
        End Function

        Private Function Child(name As String) As XElement
            If node.Element(name) Is Nothing Then node.Add(New XElement(name))
            Return node.Element(name)
        End Function

        Private Function Item(element As XElement, type As Type) As Object
            If type.Name.StartsWith("IOR") AndAlso element.Name.LocalName <> type.Name.Substring(1) Then element = New XElement(type.Name.Substring(1), element)
            Return Create(type, element, writable)
        End Function

        Private Shared Function Convert(text As String, type As Type) As Object
            If type.IsEnum Then Return [Enum].Parse(type, text)
            If type Is GetType(Date) Then Return Date.Parse(text, CultureInfo.InvariantCulture)
            Return System.Convert.ChangeType(text, type, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Text(value As Object) As String
            If TypeOf value Is Date Then Return DirectCast(value, Date).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            If TypeOf value Is Boolean Then Return If(DirectCast(value, Boolean), "true", "false")
            Return System.Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Duration(text As String) As Object()
            Dim m = Regex.Match(text, "^(-?)PT(?:(\d+)H)?(?:(\d+)M)?(?:(\d+)S)?$")
            Return {CInt(Val(m.Groups(2).Value)), CInt(Val(m.Groups(3).Value)), CInt(Val(m.Groups(4).Value)), m.Groups(1).Value = "-"}
        End Function
    End Class

End Namespace
