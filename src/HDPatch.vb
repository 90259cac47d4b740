' Lets the user open an MPEG-2 or EVO video stream, shows the values of its first sequence header,
' and writes edited values back into either the first header or every header. OpenFile fills the
' form through ReadFirstSequenceHeader, and btnGo_Click copies the form back into
' CurrentSequenceHeader before handing it to the shared MPEG2Patcher. A full-stream patch reports
' through the update, complete and error callbacks wired in HDPatch_Load. For names ending in EVO,
' a successful patch also rewrites three bytes in the title's IFO and BUP files.
Imports System.IO
Imports System.Windows.Forms

Partial Public Class HDPatch
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        ' Visual styles are enabled before InitializeComponent so that the controls it creates
        ' pick them up.
        System.Windows.Forms.Application.EnableVisualStyles()
        System.Windows.Forms.Application.DoEvents()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " Declarations "

    ''' <summary>
    ''' Values start at 1 so that the combo box index plus one gives the enum value, as in
    ''' ReadFirstSequenceHeader and btnGo_Click.
    ''' </summary>
    Public Enum eAspectRatio As Byte
        AR1x1 = 1
        AR4x3 = 2
        AR16x9 = 3
        AR221x1 = 4
    End Enum

    Public Enum eFrameRate As Byte
        FR23_97 = 1
        FR24 = 2
        FR25 = 3
        FR29_97 = 4
        FR30 = 5
        FR50 = 6
        FR59_94 = 7
        FR60 = 8
    End Enum

    Public Enum eTagType As Short
        BA = 1
        EO = 2
        B3 = 3
        OTHER = 4
        NOTAG = 5
    End Enum

    ''' <summary>
    ''' Created in HDPatch_Load, so every other handler depends on Load having run first.
    ''' </summary>
    Private MPGPatcher As MPEG2Patcher
    Private CurrentSequenceHeader As SequenceHeader
    ''' <summary>
    ''' Counts the update callbacks of one full-stream patch and is reset in PatchAllHeaders.
    ''' </summary>
    Private SeqCount As Long = 0

    Private TimerStart As DateTime

#End Region

#Region " Main "

    ''' <summary>
    ''' Single-threaded apartment is required for Windows Forms and its common dialogs such as the
    ''' file picker.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New HDPatch)
    End Sub

#End Region

#Region " Event Handlers "

    Private Sub HDPatch_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        MPGPatcher = New MPEG2Patcher
        ' The patcher reports progress, completion and failure only through these three delegates,
        ' so they must be set before any patch starts.
        MPGPatcher.CallBackMethodUpdate = New UpdateCallBack(AddressOf Me.PatchUpdate)
        MPGPatcher.CallBackMethodComplete = New CompleteCallBack(AddressOf Me.PatchComplete)
        MPGPatcher.CallBackMethodError = New ErrorCallBack(AddressOf Me.PatchError)
    End Sub

    Private Sub OpenFile()
        Dim result As DialogResult

        Try
            result = FileDialog.ShowDialog(Me)

            If result = Windows.Forms.DialogResult.OK Then
                MPGPatcher.MPEGFile = FileDialog.FileName
                tbStreamPath.Text = FileDialog.FileName

                ' Controls stay disabled while the header is read, so the user cannot act on a
                ' half-loaded file.
                ToggleControls(False)
                ReadFirstSequenceHeader()
                ToggleControls(True)

                ' The check is case-sensitive, so a name ending in "evo" takes the MPEG branch.
                ' EVO files get only the 720p post preset, and other files get the remaining
                ' three.
                If FileDialog.FileName.EndsWith("EVO") Then
                    mnu720pPre.Enabled = False
                    mnu720pPost.Enabled = True
                    mnu720pPostMPEG.Enabled = False
                    mnuFix1088.Enabled = False
                Else
                    mnu720pPre.Enabled = True
                    mnu720pPost.Enabled = False
                    mnu720pPostMPEG.Enabled = True
                    mnuFix1088.Enabled = True
                End If
            End If
        Catch ex As Exception
            ' oops
            Me.Cursor = Cursors.Default
            MsgBox("Initialization Error: " & ex.Message, MsgBoxStyle.Critical, "HDPatch Error")
            Logger.Log(ex.ToString)
            ' After a failure only the file menu and open button come back, so the user can pick
            ' another file while the edit controls stay disabled.
            mnuFile.Enabled = True
            btnOpenFile.Enabled = True
        End Try
    End Sub

    Private Sub ToggleControls(ByVal Enabled As Boolean)
        btnGo.Enabled = Enabled
        cbAspectRatio.Enabled = Enabled
        cbFirstHeaderOnly.Enabled = Enabled
        cbFrameRate.Enabled = Enabled
        tbBitrate.Enabled = Enabled
        tbHSize.Enabled = Enabled
        tbVSize.Enabled = Enabled
        tbStreamPath.Enabled = Enabled

        mnuPreset.Enabled = Enabled
        mnuFile.Enabled = Enabled

        btnOpenFile.Enabled = Enabled
    End Sub

    Private Sub ReadFirstSequenceHeader()
        Me.Cursor = Cursors.WaitCursor
        CurrentSequenceHeader = MPGPatcher.GetFirstSequenceHeader
        tbHSize.Text = CurrentSequenceHeader.HorizontalSize
        tbVSize.Text = CurrentSequenceHeader.VerticalSize
        ' Converts the 1-based enum to a 0-based index, for example AR16x9 = 3 selects item 2.
        cbAspectRatio.SelectedIndex = CurrentSequenceHeader.AspectRatio - 1
        cbFrameRate.SelectedIndex = CurrentSequenceHeader.FrameRate - 1
        tbBitrate.Text = CurrentSequenceHeader.BitRate

        lblStreamInfo.Text = CurrentSequenceHeader.ToString
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        Try
            If Me.ValidResolution Then
                ' CInt rounds numeric text, so "1920.4" becomes 1920. ValidResolution has already
                ' checked the range.
                CurrentSequenceHeader.HorizontalSize = CInt(tbHSize.Text)
                CurrentSequenceHeader.VerticalSize = CInt(tbVSize.Text)
                CurrentSequenceHeader.AspectRatio = cbAspectRatio.SelectedIndex + 1
                CurrentSequenceHeader.FrameRate = cbFrameRate.SelectedIndex + 1
                CurrentSequenceHeader.BitRate = CInt(tbBitrate.Text)

                ' The header must be handed over before either patch call, because both patch
                ' methods take no arguments.
                MPGPatcher.SetSequenceHeader(CurrentSequenceHeader)

                If FirstHeaderOnly Then
                    PatchFirstHeader()
                Else
                    PatchAllHeaders()
                End If

            End If
        Catch ex As Exception
            ' oops
            Me.Cursor = Cursors.Default
            MsgBox("Processing Error: " & ex.Message, MsgBoxStyle.Critical, "HDPatch Error")
            Logger.Log(ex.ToString)
        End Try
    End Sub

    Private Sub PatchFirstHeader()
        Me.Cursor = Cursors.WaitCursor

        TimerStart = Now

        MPGPatcher.PatchFirstSequenceHeader()

        Me.Cursor = Cursors.Default
        lblStreamInfo.Text = CurrentSequenceHeader.ToString

        ' The IFO/BUP step runs only after the stream patch succeeds, and it can throw, which
        ' btnGo_Click then reports.
        If FileDialog.FileName.EndsWith("EVO") Then
            PatchIFOFile()
            MsgBox("Patched first sequence header and IFO/BUP files!", MsgBoxStyle.Information, "Patch Complete")
        Else
            MsgBox("Patched first sequence header!", MsgBoxStyle.Information, "Patch Complete")
        End If

    End Sub

    Private Sub PatchAllHeaders()
        ' Controls stay off until PatchComplete or PatchError re-enables them through the
        ' callbacks.
        ToggleControls(False)

        PBar.Visible = True
        lblSeqHeaderCount.Visible = True
        lblHeaders.Visible = True

        SeqCount = 0
        TimerStart = Now
        Me.Cursor = Cursors.WaitCursor

        MPGPatcher.PatchAllSequenceHeaders()
    End Sub

    Private Sub PatchUpdate(ByVal PctComplete As Integer)
        ' Each callback counts as one patched header, so the final count equals the number of
        ' update calls.
        SeqCount += 1
        PBar.Value = PctComplete
        lblSeqHeaderCount.Text = SeqCount
        ' Forces a repaint so the bar and count show while patching is still going on.
        Me.Refresh()
    End Sub

    Private Sub PatchComplete()
        Dim Elapsed As Integer
        PBar.Value = 100

        ' CInt rounds the seconds, so 12.6 s is shown as "13s".
        Elapsed = CInt(Now.Subtract(TimerStart).TotalSeconds)

        Me.Cursor = Cursors.Default
        lblStreamInfo.Text = CurrentSequenceHeader.ToString

        If FileDialog.FileName.EndsWith("EVO") Then
            PatchIFOFile()
            MsgBox("Patched " & SeqCount & " sequence headers and IFO/BUP files!" & vbCrLf & "Elapsed: " & Elapsed & "s", MsgBoxStyle.Information, "Patch Complete")
        Else
            MsgBox("Patched " & SeqCount & " sequence headers!" & vbCrLf & "Elapsed: " & Elapsed & "s", MsgBoxStyle.Information, "Patch Complete")
        End If

        ToggleControls(True)

        PBar.Visible = False
        lblSeqHeaderCount.Visible = False
        lblHeaders.Visible = False
    End Sub

    Private Sub PatchError(ByVal msg As String)
        Me.Cursor = Cursors.Default
        MsgBox("Processing Error: " & msg, MsgBoxStyle.Critical, "HDPatch Error")

        ToggleControls(True)

        PBar.Visible = False
    End Sub

    Private Sub PatchIFOFile()
        Dim fi As New IO.FileInfo(FileDialog.FileName)

        ' Replace returns the path unchanged when it has no "T01.EVO", and the check below turns
        ' that case into the error. The IFO path comes first, so if only the BUP is missing, the
        ' IFO has already been written when the exception is thrown.
        For Each IFOPath As String In New String() {fi.FullName.Replace("T01.EVO", "I01.IFO"), fi.FullName.Replace("T01.EVO", "I01.BUP")}
            If IFOPath <> fi.FullName AndAlso IO.File.Exists(IFOPath) Then
                Dim fn As Integer
                fn = FreeFile()
                FileOpen(fn, IFOPath, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockWrite)
                ' Positions in these Visual Basic file functions count from 1, and the three
                ' FilePut calls write consecutive single bytes from that point.
                Seek(fn, 533L)
                FilePut(fn, CByte(43))
                FilePut(fn, CByte(24))
                FilePut(fn, CByte(128))
                FileClose(fn)
            Else
                Throw New System.Exception("Can't find IFO/BUP files for " & fi.Name & ".  Are you sure you chose the first EVO file for that title (i.e. HV00nT01.EVO)?")
            End If
        Next
    End Sub

    Private Function ValidResolution() As Boolean
        ' Or evaluates both tests, which is harmless here because IsNumeric has no side effects.
        If Not IsNumeric(tbHSize.Text) Or Not IsNumeric(tbVSize.Text) Then
            MsgBox("HSize and VSize must be numeric values")
            Return False
        End If

        Dim h As Integer = CInt(tbHSize.Text)
        Dim v As Integer = CInt(tbVSize.Text)

        ' Width must fall in 1..1920 and height in 1..1088.
        If h <= 0 Or h > 1920 Then
            MsgBox("HSize must be between 1 and 1920")
            Return False
        End If

        If v <= 0 Or v > 1088 Then
            MsgBox("VSize must be between 1 and 1088")
            Return False
        End If

        If Not IsNumeric(tbBitrate.Text) Then
            MsgBox("Bitrate must be a numeric value")
            Return False
        End If

        ' The text is converted implicitly, and a fractional value is rounded like CInt.
        Dim bitrate As Integer = tbBitrate.Text

        If bitrate <= 0 Or bitrate > 65000000 Then
            MsgBox("Bitrate must be between 1 and 65000000")
            Return False
        End If

        Return True
    End Function

    Private ReadOnly Property FirstHeaderOnly() As Boolean
        Get
            Return cbFirstHeaderOnly.Checked
        End Get
    End Property

#End Region

    Private Sub mnuFileOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileOpen.Click
        OpenFile()
    End Sub

    Private Sub btnOpenFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenFile.Click
        OpenFile()
    End Sub

    Private Sub mnu720pPre_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnu720pPre.Click
        ' A frame rate index of 3 maps to FR29_97 through the index-plus-one rule.
        tbVSize.Text = 1080
        cbFrameRate.SelectedIndex = 3
        cbFirstHeaderOnly.Checked = True
    End Sub

    Private Sub mnu720pPost_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnu720pPost.Click
        tbVSize.Text = 720
        ' Index 6 maps to FR59_94.
        cbFrameRate.SelectedIndex = 6
        cbFirstHeaderOnly.Checked = True
    End Sub

    Private Sub mnuFix1088_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFix1088.Click
        tbVSize.Text = 1080
        ' The 1088 fix clears the first-header option, so every sequence header is rewritten to
        ' 1080.
        cbFirstHeaderOnly.Checked = False
    End Sub

    Private Sub mnu720pPostMPEG_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnu720pPostMPEG.Click
        tbVSize.Text = 720
        cbFrameRate.SelectedIndex = 6
        cbFirstHeaderOnly.Checked = True
    End Sub


End Class
