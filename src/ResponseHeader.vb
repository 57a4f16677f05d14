Imports System
Imports System.Net
Imports System.Web
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions

''' <summary>
''' Holds the three parts of an HTTP status line; StatusCode maps the numeric value onto the enum.
''' </summary>
Public Class ResponseStatus

    ' http://www.w3.org/Protocols/rfc2616/rfc2616-sec10.html

    Public Enum enumStatusCode

        [Continue] = 100
        Switching_Protocols = 101
        OK = 200
        Created = 201
        Accepted = 202
        Non_Authoritative_Information = 203
        No_Content = 204
        Reset_Content = 205
        Partial_Content = 206
        Multiple_Choices = 300
        Moved_Permanently = 301
        Found = 302
        See_Other = 303
        Not_Modified = 304
        Use_Proxy = 305
        Temporary_Redirect = 307
        Bad_Request = 400
        Unauthorized = 401
        Payment_Required = 402
        Forbidden = 403
        Not_Found = 404
        Method_Not_Allowed = 405
        Not_Acceptable = 406
        Proxy_Authentication_Required = 407
        Request_Time_out = 408
        Conflict = 409
        Gone = 410
        Length_Required = 411
        Precondition_Failed = 412
        Request_Entity_Too_Large = 413
        Request_URI_Too_Large = 414
        Unsupported_Media_Type = 415
        Requested_range_not_satisfiable = 416
        Expectation_Failed = 417
        Internal_Server_Error = 500
        Not_Implemented = 501
        Bad_Gateway = 502
        Service_Unavailable = 503
        Gateway_Time_out = 504
        HTTP_Version_not_supported = 505
        ''' <summary>
        ''' Returned for any code not listed above, and for the default value 0 before any parse.
        ''' </summary>
        UNKOWN = 0

    End Enum

    ''' <summary>
    ''' Stays 0 until a status line has been parsed.
    ''' </summary>
    Private mintStatusCode As Integer = 0
    Private mstrStatusReason As String = ""
    Private mstrHTTPVersion As String = ""

    Public Sub New()

    End Sub

    Public Property StatusCodeValue() As Integer
        Get
            Return mintStatusCode
        End Get
        Set(ByVal Value As Integer)
            mintStatusCode = Value
        End Set
    End Property

    Public Property StatusReason() As String
        Get
            Return mstrStatusReason
        End Get
        Set(ByVal Value As String)
            mstrStatusReason = Value
        End Set
    End Property

    Public Property HTTPVersion() As String
        Get
            Return mstrHTTPVersion
        End Get
        Set(ByVal Value As String)
            mstrHTTPVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' IsDefined makes an unlisted code such as 299 give UNKOWN instead of an unnamed enum value.
    ''' GetFile compares the result with OK and Partial_Content, so such codes fail those checks.
    ''' </summary>
    Public ReadOnly Property StatusCode() As enumStatusCode
        Get
            Try
                If Not [Enum].IsDefined(GetType(enumStatusCode), mintStatusCode) Then Return enumStatusCode.UNKOWN
                Return CType(mintStatusCode, enumStatusCode)
            Catch e As Exception
                Return enumStatusCode.UNKOWN
            End Try
        End Get
    End Property


End Class

''' <summary>
''' Parses a raw header block into a ResponseStatus and a collection of fields, again each time
''' HeaderString is set.
''' </summary>
Public Class ResponseHeader

    ' field-name ":" [ field-value ]
    ' any number of these fields per header (
    ' each field must be terminated by CRLF

    Private mstrHeaderString As String = ""
    ''' <summary>
    ''' The default NameValueCollection ignores case in keys; if a name is added twice, Item returns
    ''' both values joined by a comma.
    ''' </summary>
    Private mcolHeaders As New System.Collections.Specialized.NameValueCollection

    Private mrsStatus As New ResponseStatus
    Private mintHeaderLength As Integer = 0

    Public Property HeaderString() As String
        Get
            Return mstrHeaderString
        End Get
        Set(ByVal Value As String)

            mstrHeaderString = Value

            ' Extract the hearder fields from the HeaderString
            ParseHeaderString()

        End Set
    End Property

    Public ReadOnly Property HeaderField() As System.Collections.Specialized.NameValueCollection
        Get
            Return mcolHeaders
        End Get
    End Property

    Public ReadOnly Property Status() As ResponseStatus
        Get
            Return mrsStatus
        End Get
    End Property


    Public Property HeaderLength() As Integer
        Get
            Return mintHeaderLength
        End Get
        Set(ByVal Value As Integer)
            mintHeaderLength = Value
        End Set
    End Property

    Public Sub New(ByVal strHeaderString As String)

        ' Assigning through the property runs the parse.
        HeaderString = strHeaderString

    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Splits the block into lines, reads the status from the line that matches the status pattern,
    ''' and adds every "name: value" line to the collection. It starts from an empty collection and
    ''' a new ResponseStatus, so nothing from an earlier header survives. A ResponseStatus obtained
    ''' before the parse is not the one Status returns afterwards.
    ''' </summary>
    Private Sub ParseHeaderString()

        mcolHeaders.Clear()
        mrsStatus = New ResponseStatus

        Dim straryHeaders As String()

        ' Status Regularexpression
        Dim reStatus As New Regex("^(?<httpversion>[^ ]+)[ ](?<statuscode>\d+)[ ](?<reasonphrase>.+)")

        ' Header fieldlines Regularexpression
        Dim re As New Regex("^(?<name>[^:]+):[ ]*(?<value>.*)")

        ' Lines are split on CRLF only, and the blank lines this produces are skipped below.
        straryHeaders = Split(mstrHeaderString, vbCrLf)

        Dim strLine As String

        ' for each field line in the string
        For Each strLine In straryHeaders
            ' if the line is not blank
            If strLine <> "" Then

                ' if it is the status line
                If reStatus.Match(strLine).Success Then

                    ' Get the status values
                    mrsStatus.HTTPVersion = reStatus.Match(strLine).Result("${httpversion}")
                    ' "HTTP/1.1 206 Partial Content" gives version "HTTP/1.1", code 206 and reason
                    ' "Partial Content". A digit run too long for Integer makes CType throw, and
                    ' the exception leaves the HeaderString setter.
                    mrsStatus.StatusCodeValue = CType(reStatus.Match(strLine).Result("${statuscode}"), Integer)
                    mrsStatus.StatusReason = reStatus.Match(strLine).Result("${reasonphrase}")

                ElseIf re.Match(strLine).Success Then ' if it is a regular header field

                    ' retrieve values
                    Dim strName As String = re.Match(strLine).Result("${name}")
                    ' The split is at the first colon only, so a value keeps its own colons;
                    ' "Content-Length: 5120" gives the name "Content-Length" and the value "5120".
                    Dim strValue As String = re.Match(strLine).Result("${value}")
                    mcolHeaders.Add(strName, strValue)

                End If
            End If
        Next strLine

    End Sub


End Class
