' Prints a debit/credit listing: each fetched record's signed Amount is split into debit and
' credit boxes, those boxes are added into running totals after each detail row prints, the page
' header shows the current time, and report start sets Letter paper and margins.
Imports GrapeCity.ActiveReports
Imports GrapeCity.ActiveReports.Document.Section
Namespace PayrollApp
Public Class SectionReport1

    Private Sub PageHeader_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles PageHeader.BeforePrint
        Me.tbDate.Value = Now
    End Sub

    Private Sub Detail_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles Detail.AfterPrint
        ' Runs after each detail row prints, so totals accumulate the values FetchData set for
        ' that record.
        Me.TotAmountDr.Value += Me.txtAmountDr.Value
        Me.TotAmountCr.Value += Me.txtAmountCr.Value

    End Sub

    Private Sub SectionReport1_FetchData(ByVal sender As Object, ByVal eArgs As GrapeCity.ActiveReports.SectionReport.FetchEventArgs) Handles Me.FetchData

        ' A negative amount becomes a positive credit, so -250 gives Cr 250 and Dr 0, while zero
        ' or positive amounts go to debit.
        If Fields.Item("Amount").Value < 0 Then
            Me.txtAmountCr.Value = (Me.Fields.Item("Amount").Value) * (-1)
            Me.txtAmountDr.Value = "0"
        Else
            Me.txtAmountDr.Value = Me.Fields.Item("Amount").Value
            Me.txtAmountCr.Value = "0"
        End If

    End Sub

    Private Sub SectionReport1_ReportStart(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ReportStart
        'Set paper size to Letter and specify custom height and width.
        Me.PageSettings.PaperWidth = 8.5
        Me.PageSettings.PaperHeight = 11

        'Set left and right margins to 0.75" and top and bottom margins to 1"
        Me.PageSettings.Margins.Left = 0.75
        Me.PageSettings.Margins.Right = 0.75
        Me.PageSettings.Margins.Bottom = 1
        Me.PageSettings.Margins.Top = 1
    End Sub
End Class
End Namespace
