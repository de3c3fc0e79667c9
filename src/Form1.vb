' Builds the main window of a converter whose title, output folders and settings point to turning
' MT940 statement files into QIF or OFX output. The constructor creates the designer controls,
' switches outgoing connections to TLS 1.2, and then sets font-based scaling and per-control
' fonts. The Load handler restores saved choices, migrates settings after a version change and
' declares the FXTable schema. It then takes one of two startup paths: inside an app package it
' goes through the license path, and otherwise it hands a LegacyIP object to the OnBoard worker,
' whose DoWork makes sure a shared data folder exists before delegating.
Imports System.IO
Imports System.Security.Permissions

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each entry is lower case with a leading dot, the same form Path.GetExtension returns for a
    ''' lower-case file name.
    ''' </summary>
    Private ReadOnly FileExtensions As String() = {".mt940", ".txt", ".sta"}
    ''' <summary>
    ''' Has no columns until Form1_Load adds them, so any use before Load sees an empty schema.
    ''' </summary>
    Private ReadOnly FXTable As New DataTable()
    ''' <summary>
    ''' Built from %userprofile%\Documents rather than the known-folder API, so a relocated
    ''' Documents folder is not followed. Unlike userDocuments this field is not ReadOnly and can be
    ''' reassigned.
    ''' </summary>
    Private QIFuserDir As String = IO.Path.Combine(IO.Path.Combine(Environment.ExpandEnvironmentVariables("%userprofile%"), "Documents"), "QIF Files")
    Private OFXuserDir As String = IO.Path.Combine(IO.Path.Combine(Environment.ExpandEnvironmentVariables("%userprofile%"), "Documents"), "OFX Files")
    Private ReadOnly userDocuments As String = IO.Path.Combine(Environment.ExpandEnvironmentVariables("%userprofile%"), "Documents")
    ''' <summary>
    ''' Started only on the unpackaged branch of Form1_Load. Its DoWork runs on a thread-pool
    ''' thread.
    ''' </summary>
    Public WithEvents OnBoard As New System.ComponentModel.BackgroundWorker() With {.WorkerReportsProgress = True}
    ''' <summary>
    ''' Constructed while the form is being created, so it captures that thread's synchronization
    ''' context and raises ProgressChanged on it.
    ''' </summary>
    Private WithEvents ProgressFlag As New Progress(Of Dictionary(Of String, Object))

    Private DownloadsFolderUWP As Windows.Storage.StorageFolder
    Private ReadOnly FileParser As New ParseFile()

    ''' <summary>
    ''' Set in Form1_Load on the packaged path from the age of the executing assembly file.
    ''' </summary>
    Private storeTest As Boolean = False
    Private storeLink As System.Uri = Nothing
    Private context As Windows.Services.Store.StoreContext = Nothing
    Private appLicense As Windows.Services.Store.StoreAppLicense = Nothing

    Public MoveForm As Boolean
    Public MoveForm_MousePosition As Point
    Private ReadOnly fLogo As Bitmap = My.Resources.MT940_16

    ''' <summary>
    ''' Receives status text from the UI thread and, in OnBoard_DoWork, from the worker thread.
    ''' </summary>
    Private WithEvents MainLabel As New LabelMSGQ
    Private boxbool As Boolean = False
    Private updateFlag As Boolean = False

    Private components As System.ComponentModel.IContainer

    Friend WithEvents Panel1 As Panel
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents SplitContainer3 As SplitContainer
    Friend WithEvents Button1 As Button
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents Button2 As Button
    Friend WithEvents FolderBrowserDialog1 As FolderBrowserDialog
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents Label1 As Label
    Friend WithEvents RadioButton4 As RadioButton
    Friend WithEvents RadioButton3 As RadioButton
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents LinkLabel1 As LinkLabel
    Friend WithEvents Label2 As Label
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents RadioButton2 As RadioButton
    Friend WithEvents RadioButton1 As RadioButton
    Friend WithEvents OFXCheck As CheckBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents LinkLabel2 As LinkLabel
    Friend WithEvents FileSystemWatcher1 As IO.FileSystemWatcher
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Column1 As DataGridViewImageColumn
    Friend WithEvents fName As DataGridViewTextBoxColumn
    Friend WithEvents Column3 As DataGridViewTextBoxColumn
    Friend WithEvents Status As DataGridViewTextBoxColumn
    Friend WithEvents SplitContainer4 As SplitContainer
    Friend WithEvents CheckBox2 As CheckBox
    Friend WithEvents LinkLabel3 As LinkLabel
    Friend WithEvents CheckBox3 As CheckBox
    Friend WithEvents Label7 As Label
    Friend WithEvents LinkLabel5 As LinkLabel
    Friend WithEvents LinkLabel4 As LinkLabel

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        ' The form font is set after InitializeComponent and paired with a 6x13 base cell and Font
        ' scaling mode. The form therefore rescales from that baseline to the measured size of
        ' this font. Each split container gets the same base so its panels scale in step with the
        ' form.
        Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        SplitContainer1.AutoScaleDimensions() = New System.Drawing.SizeF(6.0!, 13.0!)
        SplitContainer1.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        SplitContainer2.AutoScaleDimensions() = New System.Drawing.SizeF(6.0!, 13.0!)
        SplitContainer2.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        SplitContainer3.AutoScaleDimensions() = New System.Drawing.SizeF(6.0!, 13.0!)
        SplitContainer3.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        SplitContainer4.AutoScaleDimensions() = New System.Drawing.SizeF(6.0!, 13.0!)
        SplitContainer4.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font

        ' These controls get explicit Tahoma fonts so they do not inherit the larger form font set
        ' above.
        GroupBox1.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GroupBox2.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        LinkLabel1.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        LinkLabel3.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        LinkLabel4.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        LinkLabel5.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label2.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label3.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label4.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label7.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label1.Font = New System.Drawing.Font("Tahoma", 12.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label5.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label6.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CheckBox1.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CheckBox2.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CheckBox3.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        OFXCheck.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        RadioButton1.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        RadioButton2.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        RadioButton3.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        RadioButton4.Font = New System.Drawing.Font("Tahoma", 10.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.CenterToScreen()
        Me.Icon = System.Drawing.Icon.FromHandle(My.Resources.MT940.GetHicon)
        Me.Text = "galriNor MT940 to QIF and OFX Converter"
        With Me.DataGridView1
            .BackgroundColor = ColorTranslator.FromHtml("#DB9052")
            .Font = New Font("Tahoma", 9.75!)
            ' Column 0 is the narrow image column, so it is fixed to a small width.
            .Columns(0).Width = 23
        End With
        Me.LinkLabel1.Text = String.Empty
        Me.Button2.Enabled = False

        ' The schema is declared once per load. FITID is unique, so adding a row with a duplicate
        ' FITID throws a ConstraintException. Date.Today is evaluated here, so the Date default is
        ' the day the form loaded, not the day a row is added. CV has no DataType and so is a
        ' String column.
        FXTable.Columns.AddRange({New DataColumn() With {.ColumnName = "cb", .AllowDBNull = False, .DefaultValue = False, .DataType = GetType(Boolean)},
                        New DataColumn() With {.ColumnName = "Date", .AllowDBNull = False, .DefaultValue = Date.Today, .DataType = GetType(Date)},
                        New DataColumn() With {.ColumnName = "FITID", .AllowDBNull = False, .DataType = GetType(String), .Unique = True},
                        New DataColumn() With {.ColumnName = "Memo", .AllowDBNull = True, .DataType = GetType(String)},
                        New DataColumn() With {.ColumnName = "Payee", .AllowDBNull = True, .DataType = GetType(String)},
                        New DataColumn() With {.ColumnName = "Reference", .AllowDBNull = True, .DataType = GetType(String)},
                        New DataColumn() With {.ColumnName = "TRNTYPE", .AllowDBNull = False, .DefaultValue = "DEBIT", .DataType = GetType(String)},
                        New DataColumn() With {.ColumnName = "Amount", .AllowDBNull = False, .DefaultValue = 0, .DataType = GetType(Decimal)},
                        New DataColumn() With {.ColumnName = "Currency", .AllowDBNull = False, .DefaultValue = "USD", .DataType = GetType(String)},
                        New DataColumn() With {.ColumnName = "Rate", .AllowDBNull = False, .DefaultValue = 1, .DataType = GetType(Decimal)},
                        New DataColumn() With {.ColumnName = "Account", .AllowDBNull = False, .DefaultValue = "W", .DataType = GetType(String)},
                        New DataColumn() With {.ColumnName = "CV", .DefaultValue = "N"}
            })

        Me.Label6.Text = "Version: " & My.Application.Info.Version.ToString()
        ' The checkbox is enabled when either extension has an associated program.
        Me.OFXCheck.Enabled = Not String.IsNullOrEmpty(GetAssociatedProgram("ofx")) OrElse Not String.IsNullOrEmpty(GetAssociatedProgram("qif"))
        ' The two program names are joined with " / " and outer spaces are trimmed. Example: an
        ' ofx program "A" and no qif program give "A / ", which becomes "A /". If both are empty
        ' the result is "/".
        Me.OFXCheck.Text = $"Notify (OFX/QIF) {String.Join(" / ", {GetAssociatedProgram("ofx"), GetAssociatedProgram("qif")}).Trim(New Char() {" "c})}"
        ' Only whether the sgml setting is empty matters here; its content does not affect the
        ' checkbox.
        Me.CheckBox3.CheckState = If(String.IsNullOrEmpty(My.Settings.sgml), CheckState.Unchecked, CheckState.Checked)
        ' The comparison is exact and case-sensitive, so any value other than "QIF" selects
        ' RadioButton1.
        If My.Settings.SaveFileType.Equals("QIF") Then
            Me.RadioButton2.Checked = True
        Else
            Me.RadioButton1.Checked = True
        End If

        ' The same exact match applies: only "102" selects RadioButton3, and every other value
        ' selects RadioButton4.
        If My.Settings.OFXVersion.Equals("102") Then
            Me.RadioButton3.Checked = True
        Else
            Me.RadioButton4.Checked = True
        End If
        Try
            ' On unpackaged runs, a leftover update.exe in Downloads is treated as the mark of a
            ' finished update. The file is deleted and settings from the previous version are
            ' pulled forward.
            If Not IsRunningAsUwp() AndAlso IO.File.Exists(IO.Path.Combine(GetDownloadsFolder(), "update.exe")) Then
                IO.File.Delete(IO.Path.Combine(GetDownloadsFolder(), "update.exe"))
                My.Settings.Upgrade()
            End If
        Catch ex As Exception
            'first time running setup so will fail
        End Try
        '=============
        Dim _uVersion As String = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

        ' Runs when the stored product version is blank or differs from the running assembly's
        ' version. Upgrade copies the previous version's settings, and Finally stamps the current
        ' version and saves it, so the next start skips this block. Finally also covers a
        ' successful Upgrade that brought back an older prodVersion.
        If String.IsNullOrEmpty(My.Settings.prodVersion.Trim) OrElse Not My.Settings.prodVersion.Equals(_uVersion) Then
            Try
                My.Settings.Upgrade()
            Catch ex As Exception
                My.Settings.prodVersion = _uVersion
            Finally
                If Not My.Settings.prodVersion.Equals(_uVersion) Then
                    My.Settings.prodVersion = _uVersion
                End If
                My.Settings.Save()
            End Try
        End If
        MainLabel.AddItem("Loading ...")
        If IsRunningAsUwp() Then
            ' True while today is earlier than 15 days after the assembly file's creation time.
            ' Example: a file created at 10:00 on day 1 gives True through day 16, because
            ' Date.Today is midnight, and False from day 17.
            Me.storeTest = Date.Today.ToOADate < IO.Directory.GetCreationTime(Reflection.Assembly.GetExecutingAssembly().Location).AddDays(15).ToOADate
            InitializeLicense()
            ' The handler is called directly once so the license state is evaluated at startup
            ' without waiting for a change event. The store context is passed as the sender.
            Call Context_OfflineLicensesChanged(context, Nothing)
        Else
            Dim ip2 As New LegacyIP()
            ' The LegacyIP instance reaches OnBoard_DoWork as e.Argument.
            OnBoard.RunWorkerAsync(ip2)
        End If

        ' The static SystemEvents event holds a reference to this form for as long as the handler
        ' stays attached.
        AddHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanged, AddressOf SystemEvents_DisplaySettingsChanged
    End Sub

    ''' <summary>
    ''' Folds major and minor into one number: 6.1 gives 6.1, which is true, while 6.2 and 10.0 are
    ''' above it.
    ''' </summary>
    Private ReadOnly Property IsWindows7OrLower As Boolean
        Get
            Dim versionMajor As Integer = System.Environment.OSVersion.Version.Major
            Dim versionMinor As Integer = System.Environment.OSVersion.Version.Minor
            Dim version As Double = versionMajor + (versionMinor / 10)
            Return version <= 6.1
        End Get
    End Property
    Public Function IsRunningAsUwp() As Boolean
        ' GetCurrentPackageFullName does not exist before Windows 8, so older systems return False
        ' without making the call.
        If IsWindows7OrLower Then
            Return False
        Else
            Dim length As Integer = 0
            Dim sb As New Text.StringBuilder(0)

            ' It is called with a zero-length buffer only to learn whether the process has a
            ' package. A packaged process gets a buffer-size error instead of the no-package code,
            ' so any result other than that code counts as packaged.
            Dim result As Integer = SafeNativeMethods.GetCurrentPackageFullName(length, sb)

            Return result <> 15700 'APPMODEL_ERROR_NO_PACKAGE

        End If

    End Function

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' Adds WS_EX_COMPOSITED, which paints the form and its children bottom-to-top with
            ' double buffering to reduce flicker.
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' Shows the toast at most once per calendar day by storing today's OADate as text and
    ''' comparing it exactly. A failure while building or showing it is swallowed before the setting
    ''' is saved, so a later call on the same day tries again.
    ''' </summary>
    Private Sub ShowToast(dir As String)
        If String.IsNullOrEmpty(My.Settings.showtoast) OrElse Not My.Settings.showtoast.Equals(CStr(Date.Today.ToOADate)) Then
            Try
                ' dir goes in through an embedded expression in an XML literal, so LINQ to XML
                ' escapes its characters. The protocol action launches it when "Open Folder" is
                ' clicked.
                Dim xmlTemplate = <toast>
                                      <visual>
                                          <binding template="ToastImageAndText04">
                                              <image id="1" src="Images\mt940_88x88.altform-unplated_targetsize-256.png" alt="image1"/>
                                              <text id="1">Default Save path</text>
                                              <text id="2">OFX and QIF files will be saved to a folder in the Downloads folder named:</text>
                                              <text id="3">galriNor MT940 to QIF and OFX Converter</text>
                                          </binding>
                                      </visual>
                                      <actions>
                                          <action activationType="protocol" content="Open Folder" arguments=<%= dir %>/>
                                      </actions>
                                  </toast>

                Dim xmlDocument As New Windows.Data.Xml.Dom.XmlDocument()

                xmlDocument.LoadXml(xmlTemplate.ToString)
                Dim toastNotifier As Windows.UI.Notifications.ToastNotifier
                toastNotifier = Windows.UI.Notifications.ToastNotificationManager.CreateToastNotifier()

                ' Create the toast

                Dim toast As New Windows.UI.Notifications.ToastNotification(xmlDocument)


                toastNotifier.Show(toast)
                ' The date is recorded only after Show returns, so it is saved only once the
                ' notification has been handed to the notifier.
                My.Settings.showtoast = CStr(Date.Today.ToOADate)
                My.Settings.Save()
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Repaints the form after a display change such as a resolution or DPI switch.
    ''' </summary>
    Private Sub SystemEvents_DisplaySettingsChanged(sender As Object, e As EventArgs)
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' When flag is True it demands write access, and when False it demands read access. The demand
    ''' checks the code-access permission granted to the running code, not the folder's file-system
    ''' access rules. Only SecurityException is caught, so a relative or invalid path throws from
    ''' the FileIOPermission constructor to the caller.
    ''' </summary>
    Private Function DirectoryCheck(folderName As String, Optional flag As Boolean = True) As Boolean

        Dim writePermission As FileIOPermission
        If flag Then
            writePermission = New FileIOPermission(FileIOPermissionAccess.Write, folderName)
        Else
            writePermission = New FileIOPermission(FileIOPermissionAccess.Read, folderName)
        End If
        Dim _flag As Boolean
        Try
            writePermission.Demand()
            _flag = True
        Catch ex As Security.SecurityException
            Console.WriteLine($"No {If(flag, "write", "read")} permissions to directory {folderName} {vbCrLf}-> {ex.Message}")
            _flag = False
        End Try
        Return _flag
    End Function
    ''' <summary>
    ''' Runs on the worker thread. It creates a shared folder under CommonApplicationData and then
    ''' passes the worker and the event args to StartVal so that it can report progress and set the
    ''' result. Any exception is caught and shown through MainLabel, so RunWorkerCompleted sees no
    ''' error.
    ''' </summary>
    Private Sub OnBoard_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles OnBoard.DoWork
        Try
            '==============================================
            Dim xKey As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "galriNor")
            If Not Directory.Exists(xKey) Then
                Directory.CreateDirectory(xKey)
            End If
            Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
            Dim ip2 As LegacyIP = DirectCast(e.Argument, LegacyIP)
            ip2.StartVal(worker, e)
        Catch ex2 As Exception
            MainLabel.AddItem($"Er2: {ex2.Message}")

        End Try
    End Sub
End Class
