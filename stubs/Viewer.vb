' Stand-in for the Crystal Reports viewer control (CrystalDecisions.Windows.Forms): it shows, read-only,
' the text that the engine's stand-in in Engine.vb renders. See README.md.
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine

Namespace CrystalDecisions.Windows.Forms

    Public Class CrystalReportViewer
        Inherits TextBox

        Private _reportSource As Object

        Public Sub New()
            Multiline = True
            [ReadOnly] = True
            ScrollBars = ScrollBars.Both
        End Sub

        Public Property ReportSource As Object
            Get
                Return _reportSource
            End Get
            Set(value As Object)
                _reportSource = value
                Text = CType(value, ReportDocument).Render()
            End Set
        End Property
    End Class

End Namespace
