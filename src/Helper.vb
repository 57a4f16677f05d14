''' <summary>
''' Reads the /prod:, /ver: and /callcomp: switches from the application's command-line arguments
''' into shared fields, which the read-only properties then expose. ParseCommandLine has to run
''' first, because until then the properties return empty strings. It returns False if any of the
''' three values ends up empty.
''' </summary>
Public Class Helper

    Shared _product As String = ""
    Shared _version As String = ""
    Shared _callingComponent As String = ""

    Shared Function ParseCommandLine() As Boolean

        Dim boolRetValue As Boolean = True

        ' Switch names match without regard to case, while values keep their case. A repeated
        ' switch overwrites the earlier value, and arguments that do not start with a slash are
        ' ignored.
        For Each strArg As String In My.Application.CommandLineArgs

            'Check for a slash
            If strArg.Trim.StartsWith("/") Then
                'Check for a product
                If strArg.Trim.ToLower().StartsWith("/prod:") Then
                    'Get value, if we can
                    Try
                        ' "/prod:" with nothing after it gives an empty value, which the check
                        ' below turns into False.
                        _product = strArg.Trim.Substring("/prod:".Length)
                    Catch ex As Exception
                        boolRetValue = False
                    End Try
                End If

                'Check for a version
                If strArg.Trim.ToLower().StartsWith("/ver:") Then
                    'Get value
                    Try
                        _version = strArg.Trim.Substring("/ver:".Length)
                    Catch ex As Exception
                        boolRetValue = False
                    End Try
                End If

                'Checking for the calling component
                If strArg.Trim.ToLower().StartsWith("/callcomp:") Then
                    'Get value
                    Try
                        _callingComponent = strArg.Trim.Substring("/callcomp:".Length)
                    Catch ex As Exception
                        boolRetValue = False
                    End Try
                End If

            End If

        Next

        ' The fields are shared and are not reset, so a later call keeps any value found by an
        ' earlier call.
        If _product = "" Then boolRetValue = False
        If _version = "" Then boolRetValue = False
        If _callingComponent = "" Then boolRetValue = False

        ParseCommandLine = boolRetValue

    End Function

    Shared ReadOnly Property Product() As String
        Get
            Return _product
        End Get
    End Property

    Shared ReadOnly Property Version() As String
        Get
            Return _version
        End Get
    End Property

    Shared ReadOnly Property CallingComponent() As String
        Get
            Return _callingComponent
        End Get
    End Property

End Class
