' Declares the designer-managed part of the main Windows Forms window: its constructor, its
' Dispose override, its control fields, two OLE DB connection-string templates and a few
' form-level state fields. The imports bring in the SQL Client, OLE DB, file I/O, XPath and
' ClickOnce deployment namespaces for use elsewhere in the class. Each control field is declared
' WithEvents, so event handlers can attach to it through Handles clauses. Both connection strings
' hold bracketed tokens, and those tokens must be replaced with real values before a connection
' can be opened with them.
Imports System.Data.SqlClient

Imports System.Deployment
Imports System.Deployment.Application
Imports System.Xml.XPath
Imports System.Data.OleDb
Imports System.IO


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' The control fields hold Nothing until InitializeComponent assigns them, so any setup code
    ''' added to this constructor must come after that call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is still torn down even if disposing the
        ' component container throws.
        Try
            ' When disposing is False, Dispose was reached through the finalizer, so other managed
            ' objects such as the component container must not be touched.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these fields are WithEvents, assigning a new control to one detaches the
    ''' Handles-bound handlers from the old control and attaches them to the new one.
    ''' </summary>
    Friend WithEvents btnConvert As System.Windows.Forms.Button
    Friend WithEvents txtSrcImages As System.Windows.Forms.TextBox
    Friend WithEvents grpSrc As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtAnnPath As System.Windows.Forms.TextBox
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents grpImg As System.Windows.Forms.GroupBox
    Friend WithEvents btnSrcImages As System.Windows.Forms.Button
    Friend WithEvents radMove As System.Windows.Forms.RadioButton
    Friend WithEvents radCopySkip As System.Windows.Forms.RadioButton
    Friend WithEvents radCopy As System.Windows.Forms.RadioButton
    Friend WithEvents btnAnnotations As System.Windows.Forms.Button
    Friend WithEvents btnLog As System.Windows.Forms.Button
    Friend WithEvents dlgFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents grpDest As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtDestDatabase As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtDestSql As System.Windows.Forms.TextBox
    Friend WithEvents txtSrcDatabase As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtSrcSql As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cboApplication As System.Windows.Forms.ComboBox
    Friend WithEvents txtAXData As System.Windows.Forms.TextBox
    Friend WithEvents txtAXImage As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents linkSettings As System.Windows.Forms.LinkLabel
    Friend WithEvents chkConvertAnnotations As System.Windows.Forms.CheckBox
    Friend WithEvents cboDepartments As System.Windows.Forms.ComboBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents btnSrcPath As System.Windows.Forms.Button
    Friend WithEvents txtSrcDataFolder As System.Windows.Forms.TextBox
    Friend WithEvents gbItems As System.Windows.Forms.GroupBox
    Friend WithEvents chkImages As System.Windows.Forms.CheckBox
    Friend WithEvents chkLegals As System.Windows.Forms.CheckBox
    Friend WithEvents chkParties As System.Windows.Forms.CheckBox
    Friend WithEvents chkDocuments As System.Windows.Forms.CheckBox
    Friend WithEvents chkSubdivisions As System.Windows.Forms.CheckBox
    Friend WithEvents chkInstruments As System.Windows.Forms.CheckBox
    Friend WithEvents chkTables As System.Windows.Forms.CheckBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents cboInstruments As System.Windows.Forms.ComboBox
    Friend WithEvents txtDate As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents btnTestDataSource As System.Windows.Forms.Button
    Friend WithEvents btnSrcFile As System.Windows.Forms.Button
    Friend WithEvents dlgFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents txtDocNumber As System.Windows.Forms.TextBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents txtImageFolderName As System.Windows.Forms.TextBox
    Friend WithEvents txtSchema As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents chkSearchAll As System.Windows.Forms.CheckBox
    Friend WithEvents chkRotateAnnotation As System.Windows.Forms.CheckBox
    Friend WithEvents chkAnnIDs As System.Windows.Forms.CheckBox

#End Region

#Region " Constants "

    ''' <summary>
    ''' This template uses the SQLOLEDB provider with integrated Windows authentication (SSPI), so
    ''' no user name or password goes into the string. Both [database] and [server] must be
    ''' substituted first.
    ''' </summary>
    Private Const CONSTR As String = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"
    ''' <summary>
    ''' This template uses the Jet 4.0 OLE DB provider, which opens a file-based database. The
    ''' folder token and the file-name token are joined by a backslash, so the folder value should
    ''' not end with one.
    ''' </summary>
    Private Const IMGDB_CONSTR As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=[FilePath]\[Database];"
#End Region

#Region " Member Variables "

    ''' <summary>
    ''' The raw log file stream is kept in its own field, separate from the writer, so closing the
    ''' log means releasing both objects.
    ''' </summary>
    Private mLogFile As System.IO.FileStream
    Private mLogWriter As System.IO.StreamWriter
    Private mWarning As Boolean
    Private sDTname As String
    Private sDLname As String
    ''' <summary>
    ''' This field starts as Date.MinValue until it is first assigned, so any elapsed-time check
    ''' against it succeeds on its first use.
    ''' </summary>
    Private dLastStatusUpdate As Date

#End Region

End Class
