' Stand-in for the Crystal Reports engine (CrystalDecisions.CrystalReports.Engine), with only the
' members that src/ calls. It reads no .rpt file but a report in a plain XML form of its own
' (see README.md), and renders it as plain text in place of the real renderer and printer.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml.Linq
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Public Property Name As String = ""
        ''' <summary>Empty while no report is loaded.</summary>
        Public Property FileName As String = ""
        Public ReadOnly Property SummaryInfo As New SummaryInfo
        ''' <summary>The parameters of the report and of its subreports.</summary>
        Public ReadOnly Property ParameterFields As New ParameterFields
        Public ReadOnly Property Rows As New Rows(Me)
        Public ReadOnly Property Subreports As New List(Of ReportDocument)
        Public ReadOnly Property DataSourceConnections As New List(Of ConnectionInfo)
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property PrintOptions As New PrintOptions

        ''' <summary>
        ''' Reads the whole file at once, so the document works on its own copy as with a temporary
        ''' copy. A file that is not such a report throws.
        ''' </summary>
        Public Sub Load(fileName As String, method As OpenReportMethod)
            Dim root As XElement = XDocument.Load(fileName).Root
            If root.Name <> "Report" Then Throw New InvalidDataException("Load report failed: " & fileName)
            Read(root, fileName)
        End Sub

        Private Sub Read(e As XElement, file As String)
            FileName = file
            Name = If(e.@Name, "")
            SummaryInfo.ReportTitle = If(e.@Title, "")
            For Each p As XElement In e.<Parameter>
                Dim field As New ParameterField With {.Name = p.@Name, .ReportName = Name,
                    .ParameterValueType = [Enum].Parse(GetType(ParameterValueKind), If(p.@Type, "String") & "Parameter"),
                    .IsOptionalPrompt = LCase(p.@Optional) = "true"}
                If p.@Value IsNot Nothing Then field.CurrentValues.Add(p.@Value)
                ParameterFields.Add(field)
            Next
            For Each c As XElement In e.<Connection>
                DataSourceConnections.Add(New ConnectionInfo With {.ServerName = If(c.@Server, ""), .DatabaseName = If(c.@Database, ""),
                                                                   .UserID = If(c.@User, ""), .Password = If(c.@Password, "")})
            Next
            For Each t As XElement In e.<Table>
                Database.Tables.Add(New Table With {.Name = t.@Name})
            Next
            For Each r As XElement In e.<Row>
                Rows.Data.Add(r.Value)
            Next
            For Each s As XElement In e.<Subreport>
                Dim subreport As New ReportDocument
                subreport.Read(s, file)
                Subreports.Add(subreport)
                ParameterFields.AddRange(subreport.ParameterFields)
            Next
        End Sub

        ''' <summary>Sets a parameter of this document itself; one of its subreports' fails.</summary>
        Public Sub SetParameterValue(name As String, value As Object)
            Dim field As ParameterField = ParameterFields.Find(Function(p) p.Name = name AndAlso p.ReportName = Me.Name)
            If field Is Nothing Then Throw New ArgumentException("Invalid parameter field name: " & name)
            field.CurrentValues.Clear()
            field.CurrentValues.Add(value)
        End Sub

        Public Sub SetParameterValue(name As String, value As Object, subreportName As String)
            Subreports.Find(Function(s) s.Name = subreportName).SetParameterValue(name, value)
        End Sub

        ''' <summary>Sets the credentials of every connection of this document.</summary>
        Public Sub SetDatabaseLogon(user As String, password As String)
            For Each c As ConnectionInfo In DataSourceConnections
                c.UserID = user
                c.Password = password
            Next
        End Sub

        Public Sub ExportToDisk(format As ExportFormatType, fileName As String)
            Rows.Refresh()
            File.WriteAllText(fileName, format.ToString() & Environment.NewLine & Render())
        End Sub

        ''' <summary>The printer is a text file named after it in the temp folder.</summary>
        Public Sub PrintToPrinter(copies As Integer, collated As Boolean, startPage As Integer, endPage As Integer)
            Rows.Refresh()
            Dim printerFile As String = String.Join("_", PrintOptions.PrinterName.Split(Path.GetInvalidFileNameChars())) & ".txt"
            File.AppendAllText(Path.Combine(Path.GetTempPath(), printerFile),
                               "Printer " & PrintOptions.PrinterName & ", copies " & copies & Environment.NewLine & Render())
        End Sub

        ''' <summary>The report as text: title, parameters, connections, tables, rows, subreports.</summary>
        Friend Function Render() As String
            Dim s As New StringBuilder(SummaryInfo.ReportTitle & Environment.NewLine)
            For Each p As ParameterField In ParameterFields.FindAll(Function(f) f.ReportName = Name)
                s.AppendLine("Parameter " & p.Name & ": " & If(p.CurrentValues.Count = 0, "no value",
                             String.Join(", ", p.CurrentValues.ConvertAll(Function(v) Convert.ToString(v, CultureInfo.InvariantCulture)))))
            Next
            For Each c As ConnectionInfo In DataSourceConnections
                s.AppendLine("Connection " & c.ServerName & ", " & c.DatabaseName & ", user " & c.UserID & ", integrated security " & c.IntegratedSecurity)
            Next
            For Each t As Table In Database.Tables
                s.AppendLine("Table " & t.Name & If(t.LogOnInfo.ConnectionInfo.LogonProperties.ContainsKey("Connection String"),
                             ": " & t.LogOnInfo.ConnectionInfo.LogonProperties("Connection String"), ""))
            Next
            For Each r As String In Rows.Data
                s.AppendLine("Row " & r)
            Next
            For Each subreport As ReportDocument In Subreports
                s.Append("Subreport " & subreport.Name & Environment.NewLine & subreport.Render())
            Next
            Return s.ToString()
        End Function

        ''' <summary>Frees the document; one that was never loaded closes too.</summary>
        Public Sub Close()
            FileName = ""
            ParameterFields.Clear()
            DataSourceConnections.Clear()
            Database.Tables.Clear()
            Rows.Data.Clear()
            Subreports.Clear()
        End Sub

        Public Sub Dispose()
            Close()
        End Sub
    End Class

    Public Class Rows
        Private ReadOnly Document As ReportDocument
        Friend ReadOnly Data As New List(Of String)

        Friend Sub New(document As ReportDocument)
            Me.Document = document
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Data.Count
            End Get
        End Property

        ''' <summary>Runs the report: a closed one, or a required parameter with no value, fails.</summary>
        Public Sub Refresh()
            If Document.FileName = "" Then Throw New InvalidOperationException("Load report failed.")
            If Document.ParameterFields.Exists(Function(p) Not p.IsOptionalPrompt AndAlso p.CurrentValues.Count = 0) Then
                Throw New InvalidOperationException("Missing parameter values.")
            End If
        End Sub
    End Class

    Public Class SummaryInfo
        Public Property ReportTitle As String = ""
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New List(Of Table)
    End Class

    Public Class Table
        Public Property Name As String
        Public ReadOnly Property LogOnInfo As New TableLogOnInfo
    End Class

    Public Class PrintOptions
        Public Property PrinterName As String = ""
    End Class

End Namespace
