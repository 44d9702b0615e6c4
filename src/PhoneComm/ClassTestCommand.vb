' Holds one test command's definition as strings that are fixed at construction and exposed
' through read-only properties under other names. Only timeout computes anything: it pairs the
' comma-separated option names with the comma-separated defaults by position to find TIMEOUT.
Namespace PhoneComm
Public Class ClassTestCommand

    Private command As String
    Private explanation As String
    Private tx_opcode As String
    Private rx_opcode As String
    Private data_fields As String
    Private data_defaults As String
    ''' <summary>
    ''' Comma-separated names; the entry at the same position in options_defaults is that option's
    ''' default value, and timeout relies on this pairing.
    ''' </summary>
    Private options_fields As String
    Private options_defaults As String

    Private data_width As String
    Private description As String

    ''' <summary>
    ''' Stores every argument unchanged; nothing is split or checked until timeout is read.
    ''' </summary>
    Public Sub New(ByVal command_inp As String, ByVal explanation_inp As String, ByVal tx_opcode_inp As String, ByVal rx_opcode_inp As String, ByVal data_fields_inp As String, ByVal data_defaults_inp As String, ByVal options_fields_inp As String, ByVal options_defaults_inp As String, ByVal data_width_inp As String, ByVal description_inp As String)

        command = command_inp
        explanation = explanation_inp
        tx_opcode = tx_opcode_inp
        rx_opcode = rx_opcode_inp           ' not used for the group code generation
        data_fields = data_fields_inp
        data_defaults = data_defaults_inp
        options_fields = options_fields_inp
        options_defaults = options_defaults_inp
        data_width = data_width_inp
        description = description_inp

    End Sub


    Public ReadOnly Property name() As String
        Get
            Return command
        End Get
    End Property


    Public ReadOnly Property descr() As String
        Get
            Return description
        End Get
    End Property

    Public ReadOnly Property data_names() As String
        Get
            Return data_fields
        End Get
    End Property

    Public ReadOnly Property data_values() As String
        Get
            Return data_defaults
        End Get
    End Property

    Public ReadOnly Property options_names() As String
        Get
            Return options_fields
        End Get
    End Property

    Public ReadOnly Property options_values() As String
        Get
            Return options_defaults
        End Get
    End Property

    Public ReadOnly Property opcode() As String
        Get
            Return tx_opcode
        End Get
    End Property

    Public ReadOnly Property data_size() As String
        Get
            Return data_width
        End Get
    End Property

    Public ReadOnly Property command_explanation() As String
        Get
            Return explanation
        End Get
    End Property

    ''' <summary>
    ''' Returns the TIMEOUT option's default as an integer, or -1 when no field is named exactly
    ''' TIMEOUT or that field has no matching default. For example, names "RETRY,TIMEOUT" with
    ''' defaults "3,250" give 250, while defaults "3" give -1.
    ''' </summary>
    Public ReadOnly Property timeout() As Integer
        Get
            Dim timeout_found As Boolean
            Dim timeout_val As Integer
            Dim options_fields_array() As String
            Dim options_defaults_array() As String

            Dim i As Integer
            timeout_found = False
            options_fields_array = Split(options_fields, ",")
            options_defaults_array = Split(options_values, ",")

            i = 0
            ' Every match overwrites timeout_val, so if TIMEOUT is listed twice the later one
            ' wins; a name with surrounding spaces does not match.
            For Each field_name As String In options_fields_array
                Select Case field_name
                    Case "TIMEOUT"
                        timeout_found = True
                        If i > options_defaults_array.Length - 1 Then
                            timeout_val = -1
                        Else
                            ' Val reads only the leading number, so a default of "30s" gives 30
                            ' and a non-numeric default gives 0.
                            timeout_val = Val(options_defaults_array(i))
                        End If

                End Select
                ' Incremented for every field, not only for matches, so i stays the index into
                ' options_defaults_array.
                i = i + 1
            Next
            If timeout_found = True Then
                timeout = timeout_val
            Else
                timeout = -1
            End If

        End Get

    End Property


End Class
End Namespace
