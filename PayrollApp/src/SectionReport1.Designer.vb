Namespace PayrollApp
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class SectionReport1
    Inherits GrapeCity.ActiveReports.SectionReport

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the ActiveReports Designer
    'It can be modified using the ActiveReports Designer.
    'Do not modify it using the code editor.
    Private WithEvents PageHeader As GrapeCity.ActiveReports.SectionReportModel.PageHeader
    Private WithEvents Detail As GrapeCity.ActiveReports.SectionReportModel.Detail
    Private WithEvents PageFooter As GrapeCity.ActiveReports.SectionReportModel.PageFooter

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(SectionReport1))
        Me.PageHeader = New GrapeCity.ActiveReports.SectionReportModel.PageHeader
        Me.Label1 = New GrapeCity.ActiveReports.SectionReportModel.Label
        Me.Label2 = New GrapeCity.ActiveReports.SectionReportModel.Label
        Me.tbDate = New GrapeCity.ActiveReports.SectionReportModel.TextBox
        Me.Detail = New GrapeCity.ActiveReports.SectionReportModel.Detail
        Me.txtAcctNo = New GrapeCity.ActiveReports.SectionReportModel.TextBox
        Me.txtDesc = New GrapeCity.ActiveReports.SectionReportModel.TextBox
        Me.txtBranch = New GrapeCity.ActiveReports.SectionReportModel.TextBox
        Me.txtAmountDr = New GrapeCity.ActiveReports.SectionReportModel.TextBox
        Me.txtAmountCr = New GrapeCity.ActiveReports.SectionReportModel.TextBox
        Me.PageFooter = New GrapeCity.ActiveReports.SectionReportModel.PageFooter
        Me.GrDetail = New GrapeCity.ActiveReports.SectionReportModel.GroupHeader
        Me.Label3 = New GrapeCity.ActiveReports.SectionReportModel.Label
        Me.Label4 = New GrapeCity.ActiveReports.SectionReportModel.Label
        Me.Label5 = New GrapeCity.ActiveReports.SectionReportModel.Label
        Me.Label6 = New GrapeCity.ActiveReports.SectionReportModel.Label
        Me.Label7 = New GrapeCity.ActiveReports.SectionReportModel.Label
        Me.GroupFooter1 = New GrapeCity.ActiveReports.SectionReportModel.GroupFooter
        Me.TotAmountDr = New GrapeCity.ActiveReports.SectionReportModel.TextBox
        Me.TotAmountCr = New GrapeCity.ActiveReports.SectionReportModel.TextBox
        Me.Line = New GrapeCity.ActiveReports.SectionReportModel.Line
        Me.Line1 = New GrapeCity.ActiveReports.SectionReportModel.Line
        Me.Line2 = New GrapeCity.ActiveReports.SectionReportModel.Line
        Me.Line3 = New GrapeCity.ActiveReports.SectionReportModel.Line
        Me.Line4 = New GrapeCity.ActiveReports.SectionReportModel.Line
        Me.Line5 = New GrapeCity.ActiveReports.SectionReportModel.Line
        CType(Me.Label1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Label2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbDate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtAcctNo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtDesc, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtBranch, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtAmountDr, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtAmountCr, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Label3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Label4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Label5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Label6, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Label7, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TotAmountDr, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TotAmountCr, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'PageHeader
        '
        Me.PageHeader.Controls.AddRange(New GrapeCity.ActiveReports.SectionReportModel.ARControl() {Me.Label1, Me.Label2, Me.tbDate})
        Me.PageHeader.Height = 0.9305556!
        Me.PageHeader.Name = "PageHeader"
        '
        'Label1
        '
        Me.Label1.Height = 0.2!
        Me.Label1.HyperLink = Nothing
        Me.Label1.Left = 2.868!
        Me.Label1.Name = "Label1"
        Me.Label1.Style = "font-size: 14pt; font-weight: bold; text-align: center"
        Me.Label1.Text = "Lakeside Trust"
        Me.Label1.Top = 0.076!
        Me.Label1.Width = 1.243!
        '
        'Label2
        '
        Me.Label2.Height = 0.2013889!
        Me.Label2.HyperLink = Nothing
        Me.Label2.Left = 2.201!
        Me.Label2.Name = "Label2"
        Me.Label2.Style = "font-size: 12pt; font-weight: bold; text-align: center"
        Me.Label2.Text = "Payroll Reconciliation Worksheet"
        Me.Label2.Top = 0.276!
        Me.Label2.Width = 2.972!
        '
        'tbDate
        '
        Me.tbDate.Height = 0.2013889!
        Me.tbDate.Left = 3.111!
        Me.tbDate.Name = "tbDate"
        Me.tbDate.Style = "text-align: center"
        Me.tbDate.Text = "TextBox1"
        Me.tbDate.Top = 0.477!
        Me.tbDate.Width = 1.0!
        '
        'Detail
        '
        Me.Detail.Controls.AddRange(New GrapeCity.ActiveReports.SectionReportModel.ARControl() {Me.txtAcctNo, Me.txtDesc, Me.txtBranch, Me.txtAmountDr, Me.txtAmountCr})
        Me.Detail.Height = 0.125!
        Me.Detail.Name = "Detail"
        '
        'txtAcctNo
        '
        Me.txtAcctNo.CanShrink = True
        Me.txtAcctNo.DataField = "AcctNo"
        Me.txtAcctNo.DistinctField = "Acctno"
        Me.txtAcctNo.Height = 0.2!
        Me.txtAcctNo.Left = 0!
        Me.txtAcctNo.MultiLine = False
        Me.txtAcctNo.Name = "txtAcctNo"
        Me.txtAcctNo.Style = "font-size: 8pt; text-align: right"
        Me.txtAcctNo.Text = "AcctNo"
        Me.txtAcctNo.Top = 0!
        Me.txtAcctNo.Width = 0.6875!
        '
        'txtDesc
        '
        Me.txtDesc.CanShrink = True
        Me.txtDesc.DataField = "Descrip"
        Me.txtDesc.Height = 0.2!
        Me.txtDesc.Left = 1.612!
        Me.txtDesc.MultiLine = False
        Me.txtDesc.Name = "txtDesc"
        Me.txtDesc.Style = "font-size: 8pt"
        Me.txtDesc.Text = "Desc"
        Me.txtDesc.Top = 0!
        Me.txtDesc.Width = 2.4995!
        '
        'txtBranch
        '
        Me.txtBranch.CanShrink = True
        Me.txtBranch.DataField = "Branch"
        Me.txtBranch.Height = 0.2!
        Me.txtBranch.Left = 0.844!
        Me.txtBranch.Name = "txtBranch"
        Me.txtBranch.Style = "font-size: 8pt; text-align: right"
        Me.txtBranch.Text = "Branch"
        Me.txtBranch.Top = 0!
        Me.txtBranch.Width = 0.625!
        '
        'txtAmountDr
        '
        Me.txtAmountDr.CanShrink = True
        Me.txtAmountDr.DataField = "Debit_Amt"
        Me.txtAmountDr.Height = 0.2!
        Me.txtAmountDr.Left = 4.1745!
        Me.txtAmountDr.Name = "txtAmountDr"
        Me.txtAmountDr.OutputFormat = resources.GetString("txtAmountDr.OutputFormat")
        Me.txtAmountDr.Style = "font-size: 8pt; text-align: right"
        Me.txtAmountDr.Text = Nothing
        Me.txtAmountDr.Top = 0!
        Me.txtAmountDr.Width = 1.0!
        '
        'txtAmountCr
        '
        Me.txtAmountCr.CanShrink = True
        Me.txtAmountCr.DataField = "Credit_Amt"
        Me.txtAmountCr.Height = 0.2!
        Me.txtAmountCr.Left = 5.299!
        Me.txtAmountCr.Name = "txtAmountCr"
        Me.txtAmountCr.OutputFormat = resources.GetString("txtAmountCr.OutputFormat")
        Me.txtAmountCr.Style = "font-size: 8pt; text-align: right"
        Me.txtAmountCr.Text = "Amount"
        Me.txtAmountCr.Top = 0!
        Me.txtAmountCr.Width = 1.0!
        '
        'PageFooter
        '
        Me.PageFooter.Name = "PageFooter"
        '
        'GrDetail
        '
        Me.GrDetail.Controls.AddRange(New GrapeCity.ActiveReports.SectionReportModel.ARControl() {Me.Label3, Me.Label4, Me.Label5, Me.Label6, Me.Label7})
        Me.GrDetail.Height = 0.1944444!
        Me.GrDetail.Name = "GrDetail"
        '
        'Label3
        '
        Me.Label3.Height = 0.2!
        Me.Label3.HyperLink = Nothing
        Me.Label3.Left = 0.15625!
        Me.Label3.Name = "Label3"
        Me.Label3.Style = "color: Black; font-size: 8pt; font-weight: bold; text-align: center"
        Me.Label3.Text = "Acct No"
        Me.Label3.Top = 0.025!
        Me.Label3.Width = 0.6875!
        '
        'Label4
        '
        Me.Label4.Height = 0.2!
        Me.Label4.HyperLink = Nothing
        Me.Label4.Left = 0.96875!
        Me.Label4.Name = "Label4"
        Me.Label4.Style = "color: Black; text-align: center"
        Me.Label4.Text = "Branch"
        Me.Label4.Top = 0.025!
        Me.Label4.Width = 0.6875!
        '
        'Label5
        '
        Me.Label5.Height = 0.2!
        Me.Label5.HyperLink = Nothing
        Me.Label5.Left = 1.65625!
        Me.Label5.Name = "Label5"
        Me.Label5.Style = "color: Black; font-size: 8pt; font-weight: bold; text-align: center"
        Me.Label5.Text = "Description"
        Me.Label5.Top = 0.025!
        Me.Label5.Width = 1.0!
        '
        'Label6
        '
        Me.Label6.Height = 0.2!
        Me.Label6.HyperLink = Nothing
        Me.Label6.Left = 5.53125!
        Me.Label6.Name = "Label6"
        Me.Label6.Style = "color: Black; font-size: 8pt; font-weight: bold; text-align: center"
        Me.Label6.Text = "Credit Amt"
        Me.Label6.Top = 0.025!
        Me.Label6.Width = 0.8125!
        '
        'Label7
        '
        Me.Label7.Height = 0.2!
        Me.Label7.HyperLink = Nothing
        Me.Label7.Left = 4.21875!
        Me.Label7.Name = "Label7"
        Me.Label7.Style = "background-color: GhostWhite; color: Black; font-size: 8pt; font-weight: bold; t" & _
            "ext-align: center"
        Me.Label7.Text = "Debit Amt"
        Me.Label7.Top = 0.025!
        Me.Label7.Width = 1.1875!
        '
        'GroupFooter1
        '
        Me.GroupFooter1.Controls.AddRange(New GrapeCity.ActiveReports.SectionReportModel.ARControl() {Me.TotAmountDr, Me.TotAmountCr, Me.Line, Me.Line1, Me.Line2, Me.Line3, Me.Line4, Me.Line5})
        Me.GroupFooter1.Height = 0.3194444!
        Me.GroupFooter1.Name = "GroupFooter1"
        '
        'TotAmountDr
        '
        Me.TotAmountDr.DistinctField = "Debit_Amt"
        Me.TotAmountDr.Height = 0.2!
        Me.TotAmountDr.Left = 4.174!
        Me.TotAmountDr.Name = "TotAmountDr"
        Me.TotAmountDr.OutputFormat = resources.GetString("TotAmountDr.OutputFormat")
        Me.TotAmountDr.Style = "text-align: right"
        Me.TotAmountDr.SummaryGroup = "grDetail"
        Me.TotAmountDr.Text = Nothing
        Me.TotAmountDr.Top = 0.062!
        Me.TotAmountDr.Width = 1.0!
        '
        'TotAmountCr
        '
        Me.TotAmountCr.DistinctField = "txtamountDr"
        Me.TotAmountCr.Height = 0.2!
        Me.TotAmountCr.Left = 5.299!
        Me.TotAmountCr.Name = "TotAmountCr"
        Me.TotAmountCr.OutputFormat = resources.GetString("TotAmountCr.OutputFormat")
        Me.TotAmountCr.Style = "text-align: right"
        Me.TotAmountCr.SummaryGroup = "grDetail"
        Me.TotAmountCr.Text = Nothing
        Me.TotAmountCr.Top = 0.062!
        Me.TotAmountCr.Width = 1.0!
        '
        'Line
        '
        Me.Line.Height = 0.0!
        Me.Line.Left = 4.174!
        Me.Line.LineWeight = 1.0!
        Me.Line.Name = "Line"
        Me.Line.Top = 3.725291E-09!
        Me.Line.Width = 1.0!
        Me.Line.X1 = 4.174!
        Me.Line.X2 = 5.174!
        Me.Line.Y1 = 3.725291E-09!
        Me.Line.Y2 = 3.725291E-09!
        '
        'Line1
        '
        Me.Line1.Height = 0.0!
        Me.Line1.Left = 4.174!
        Me.Line1.LineWeight = 1.0!
        Me.Line1.Name = "Line1"
        Me.Line1.Top = 0.25!
        Me.Line1.Width = 1.0!
        Me.Line1.X1 = 4.174!
        Me.Line1.X2 = 5.174!
        Me.Line1.Y1 = 0.25!
        Me.Line1.Y2 = 0.25!
        '
        'Line2
        '
        Me.Line2.Height = 0.0!
        Me.Line2.Left = 4.174!
        Me.Line2.LineWeight = 1.0!
        Me.Line2.Name = "Line2"
        Me.Line2.Top = 0.3125!
        Me.Line2.Width = 1.0!
        Me.Line2.X1 = 4.174!
        Me.Line2.X2 = 5.174!
        Me.Line2.Y1 = 0.3125!
        Me.Line2.Y2 = 0.3125!
        '
        'Line3
        '
        Me.Line3.Height = 0.0!
        Me.Line3.Left = 5.3615!
        Me.Line3.LineWeight = 1.0!
        Me.Line3.Name = "Line3"
        Me.Line3.Top = 3.725291E-09!
        Me.Line3.Width = 1.0!
        Me.Line3.X1 = 5.3615!
        Me.Line3.X2 = 6.3615!
        Me.Line3.Y1 = 3.725291E-09!
        Me.Line3.Y2 = 3.725291E-09!
        '
        'Line4
        '
        Me.Line4.Height = 0.0!
        Me.Line4.Left = 5.3615!
        Me.Line4.LineWeight = 1.0!
        Me.Line4.Name = "Line4"
        Me.Line4.Top = 0.25!
        Me.Line4.Width = 1.0!
        Me.Line4.X1 = 5.3615!
        Me.Line4.X2 = 6.3615!
        Me.Line4.Y1 = 0.25!
        Me.Line4.Y2 = 0.25!
        '
        'Line5
        '
        Me.Line5.Height = 0.0!
        Me.Line5.Left = 5.3615!
        Me.Line5.LineWeight = 1.0!
        Me.Line5.Name = "Line5"
        Me.Line5.Top = 0.3125!
        Me.Line5.Width = 1.0!
        Me.Line5.X1 = 5.3615!
        Me.Line5.X2 = 6.3615!
        Me.Line5.Y1 = 0.3125!
        Me.Line5.Y2 = 0.3125!
        '
        'SectionReport1
        '
        Me.MasterReport = False
        Me.PageSettings.DefaultPaperSize = False
        Me.PageSettings.Margins.Left = 0.5!
        Me.PageSettings.Margins.Right = 0.77!
        Me.PageSettings.Orientation = GrapeCity.ActiveReports.Document.Section.PageOrientation.Portrait
        Me.PageSettings.PaperHeight = 11!
        Me.PageSettings.PaperWidth = 8.5!
        Me.Sections.Add(Me.PageHeader)
        Me.Sections.Add(Me.GrDetail)
        Me.Sections.Add(Me.Detail)
        Me.Sections.Add(Me.GroupFooter1)
        Me.Sections.Add(Me.PageFooter)
        Me.StyleSheet.Add(New DDCssLib.StyleSheetRule("font-family: Arial; font-style: normal; text-decoration: none; font-weight: norma" & _
                    "l; font-size: 10pt; color: Black; ddo-char-set: 204", "Normal"))
        Me.StyleSheet.Add(New DDCssLib.StyleSheetRule("font-size: 16pt; font-weight: bold", "Heading1", "Normal"))
        Me.StyleSheet.Add(New DDCssLib.StyleSheetRule("font-family: Times New Roman; font-size: 14pt; font-weight: bold; font-style: ita" & _
                    "lic", "Heading2", "Normal"))
        Me.StyleSheet.Add(New DDCssLib.StyleSheetRule("font-size: 13pt; font-weight: bold", "Heading3", "Normal"))
        CType(Me.Label1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Label2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbDate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtAcctNo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtDesc, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtBranch, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtAmountDr, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtAmountCr, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Label3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Label4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Label5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Label6, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Label7, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TotAmountDr, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TotAmountCr, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Private WithEvents Label1 As GrapeCity.ActiveReports.SectionReportModel.Label
    Private WithEvents Label2 As GrapeCity.ActiveReports.SectionReportModel.Label
    Private WithEvents tbDate As GrapeCity.ActiveReports.SectionReportModel.TextBox
    Private WithEvents txtAcctNo As GrapeCity.ActiveReports.SectionReportModel.TextBox
    Private WithEvents GrDetail As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupFooter1 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents Label3 As GrapeCity.ActiveReports.SectionReportModel.Label
    Private WithEvents Label4 As GrapeCity.ActiveReports.SectionReportModel.Label
    Private WithEvents Label5 As GrapeCity.ActiveReports.SectionReportModel.Label
    Private WithEvents Label6 As GrapeCity.ActiveReports.SectionReportModel.Label
    Private WithEvents Label7 As GrapeCity.ActiveReports.SectionReportModel.Label
    Private WithEvents txtDesc As GrapeCity.ActiveReports.SectionReportModel.TextBox
    Private WithEvents txtBranch As GrapeCity.ActiveReports.SectionReportModel.TextBox
    Private WithEvents txtAmountDr As GrapeCity.ActiveReports.SectionReportModel.TextBox
    Private WithEvents txtAmountCr As GrapeCity.ActiveReports.SectionReportModel.TextBox
    Private WithEvents TotAmountDr As GrapeCity.ActiveReports.SectionReportModel.TextBox
    Private WithEvents TotAmountCr As GrapeCity.ActiveReports.SectionReportModel.TextBox
    Private WithEvents Line As GrapeCity.ActiveReports.SectionReportModel.Line
    Private WithEvents Line1 As GrapeCity.ActiveReports.SectionReportModel.Line
    Private WithEvents Line2 As GrapeCity.ActiveReports.SectionReportModel.Line
    Private WithEvents Line3 As GrapeCity.ActiveReports.SectionReportModel.Line
    Private WithEvents Line4 As GrapeCity.ActiveReports.SectionReportModel.Line
    Private WithEvents Line5 As GrapeCity.ActiveReports.SectionReportModel.Line
End Class
End Namespace
