''' <summary>
''' The viewer window of a report: Report.Preview shows it, and Report.PrintTo prints through it.
''' </summary>
Public Class frmCRWViewer

    ''' <summary>The caption of the message boxes that the form shows.</summary>
    Public AppName As String

    Public Property report() As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Get
            Return CrystalReportViewer1.ReportSource
        End Get
        Set(ByVal value As CrystalDecisions.CrystalReports.Engine.ReportDocument)
            CrystalReportViewer1.ReportSource = value
        End Set
    End Property

    Public Sub AskForPrint(ByVal pPrinterName As String)
        If MsgBox("Imprimer le rapport sur l'imprimante '" & pPrinterName & "' ?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, AppName) = MsgBoxResult.Yes Then
            PrintToPrinter(pPrinterName, 1, False)
        End If
    End Sub

    ''' <summary>
    ''' A failure is shown in a message box, or thrown to the caller in silent mode, which shows
    ''' no window.
    ''' </summary>
    Public Sub PrintToPrinter(ByVal pPrinterName As String, ByVal pNbCopy As Integer, ByVal pSilent As Boolean)
        Try
            report.PrintOptions.PrinterName = pPrinterName
            report.PrintToPrinter(pNbCopy, False, 0, 0)
        Catch ex As Exception
            If pSilent Then Throw
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, AppName)
        End Try
    End Sub

End Class
