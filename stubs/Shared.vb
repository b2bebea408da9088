' Stand-in for the Crystal Reports engine (CrystalDecisions.Shared): the shared types of the
' stand-in in Engine.vb, with only the members that src/ calls. See README.md.
Namespace CrystalDecisions.Shared

    Public Enum OpenReportMethod
        OpenReportByTempCopy
    End Enum

    Public Enum ParameterValueKind
        StringParameter
        NumberParameter
        DateParameter
        DateTimeParameter
    End Enum

    Public Enum ExportFormatType
        PortableDocFormat
        Excel
        WordForWindows
        RichText
        HTML40
        HTML32
    End Enum

    Public Class ParameterField
        Public Property Name As String
        ''' <summary>The Name of the report or subreport that holds the field.</summary>
        Public Property ReportName As String
        Public Property ParameterValueType As ParameterValueKind
        Public Property IsOptionalPrompt As Boolean
        Public ReadOnly Property CurrentValues As New ParameterValues

        ''' <summary>Setting it to False drops the current values.</summary>
        Public Property HasCurrentValue As Boolean
            Get
                Return CurrentValues.Count > 0
            End Get
            Set(value As Boolean)
                If Not value Then CurrentValues.Clear()
            End Set
        End Property
    End Class

    Public Class ParameterFields
        Inherits List(Of ParameterField)

        ''' <summary>The first field of that name, or Nothing.</summary>
        Default Public Overloads ReadOnly Property Item(name As String) As ParameterField
            Get
                Return Find(Function(p) p.Name = name)
            End Get
        End Property
    End Class

    Public Class ParameterValues
        Inherits List(Of Object)

        Public Property IsNoValue As Boolean
            Get
                Return Count = 0
            End Get
            Set(value As Boolean)
                If value Then Clear()
            End Set
        End Property
    End Class

    ''' <summary>A database connection of a report, and the logon of a table.</summary>
    Public Class ConnectionInfo
        Public Property ServerName As String = ""
        Public Property DatabaseName As String = ""
        Public Property UserID As String = ""
        Public Property Password As String = ""
        Public Property IntegratedSecurity As Boolean
        Public ReadOnly Property LogonProperties As New NameValuePairs

        Public Sub SetConnection(server As String, database As String, integratedSecurity As Boolean)
            ServerName = server
            DatabaseName = database
            Me.IntegratedSecurity = integratedSecurity
        End Sub

        ''' <summary>Leaves IntegratedSecurity as it is.</summary>
        Public Sub SetConnection(server As String, database As String, user As String, password As String)
            ServerName = server
            DatabaseName = database
            UserID = user
            Me.Password = password
        End Sub
    End Class

    Public Class TableLogOnInfo
        Public ReadOnly Property ConnectionInfo As New ConnectionInfo
    End Class

    Public Class NameValuePairs
        Inherits Dictionary(Of String, Object)

        Public Sub [Set](name As String, value As Object)
            Me(name) = value
        End Sub
    End Class

End Namespace
