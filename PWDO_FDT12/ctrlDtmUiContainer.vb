Imports System.Windows.Forms
Partial Class ctrlDtmUiContainer
    Inherits UserControl

    Private m_DtmUiControl As Object = Nothing
    Private m_Control As Control = Nothing
    Private m_LastError As String = ""

#Region ".Net Versioning"
    ''' <summary>
    ''' True only when the CLSID is registered with a RuntimeVersion no newer than the running CLR.
    ''' A missing RuntimeVersion value returns False without setting LastError.
    ''' </summary>
    Private Function CheckDotNetVersion(ByVal clsid As Guid) As Boolean
        Const RUNTIME_VERSION As String = "RuntimeVersion"

        Dim rkComObj As Microsoft.Win32.RegistryKey
        Dim dtmVersion As System.Version
        Dim hostVersion As System.Version
        Dim runtimeString As String
        Dim haveNetOcx As Boolean

        haveNetOcx = False
        rkComObj = Nothing

        Try
            'HKEY_CLASSES_ROOT\CLSID\{B71093BF-F9B6-4297-9D54-7275B6E88897}
            rkComObj = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\" + clsid.ToString("B") + "\InProcServer32")

            If (rkComObj Is Nothing) Then
                m_LastError = "Unable to find CLSID"
            Else
                ' get .Net version 
                runtimeString = CStr(rkComObj.GetValue(RUNTIME_VERSION))
                If Not runtimeString Is Nothing Then
                    ' Substring(1) drops the leading "v", e.g. "v4.0.30319" becomes 4.0.30319.
                    dtmVersion = New Version(runtimeString.Substring(1))
                    hostVersion = System.Environment.Version
                    ' Environment.Version is the running CLR, e.g. 4.0.30319.42000 is not less
                    ' than 4.0.30319, so the control is accepted.
                    If hostVersion.CompareTo(dtmVersion) < 0 Then
                        ' tell user: object needs a newer version of .NET
                        m_LastError = "Object needs a newer version of .NET"
                    Else
                        ' all ok, instantiate the control
                        haveNetOcx = True
                    End If
                End If
            End If

        Catch ex As Exception
            ' Ignore, this is simply not the object we need
        Finally
            If (rkComObj IsNot Nothing) Then rkComObj.Close()
        End Try

        Return haveNetOcx
    End Function

#End Region

    Public ReadOnly Property DtmUiControl() As Object
        Get
            Return m_DtmUiControl
        End Get
    End Property

    Public ReadOnly Property LastError() As String
        Get
            Return m_LastError
        End Get
    End Property

    Public Function LoadControl(classname As String) As Object
        Dim typ As Type = Nothing
        Dim ocx As ctrlPWAxHost = Nothing

        Dim obj As Object = CreateObject(classname)
        typ = If(TypeOf obj Is Control, obj.GetType(), Type.GetTypeFromProgID(classname))
        If typ.IsSubclassOf(GetType(System.Windows.Forms.Control)) Then
            'control derived from Control
            ShowData(PROT_INFO, "Class <" + classname + "> instantiated as .Net control!", Nothing, Nothing)
            m_Control = DirectCast(obj, Control)
        Else
            ShowData(PROT_INFO, "Class <" + classname + "> instantiated as COM control!", Nothing, Nothing)
            ocx = New ctrlPWAxHost(typ)
            m_Control = ocx
            ' The AxHost is bracketed with BeginInit/EndInit around being added to Controls.
            ' GetOcx is read only after EndInit.
            ocx.BeginInit()
        End If

        'Location has to be set: it is documented in case of AxHost control [...];
        'and was reported in case the control is a Windows Form!
        m_Control.Location = New Point(0, 0)
        m_Control.TabIndex = 0

        Me.Controls.Add(m_Control)
        If (ocx IsNot Nothing) Then
            ocx.EndInit()
            ' For COM controls the caller gets the ActiveX object itself; for .NET controls it
            ' gets the Control.
            m_DtmUiControl = ocx.GetOcx()
        Else
            'set property interface to the UI control (FDT frame)
            m_DtmUiControl = m_Control
        End If

        Return m_DtmUiControl
    End Function

    ''' <summary>
    ''' Requires LoadControl to have run, since m_Control is used directly. UNKNOWN and DETERMINE
    ''' are resolved to FIXED or SIZEABLE by probing.
    ''' </summary>
    Public Function SetSizeableState(sizeabletype As CONTROL_SIZEABLE) As Size

        'Sizeability of windowless control is cast in stone by each instance
        'Sizeability of any ActiveX control is guessed restoring the way FDT Frame applied sizing
        'to Type E DTM ActiveX;
        'the only way to ensure it works right is thoroughly testing each Type A/B DTM;
        'sizeability of top level control will be checked to comply the way sizeability is strictly specified
        'for PACTware programming language (e.g., VB6-RAD, .Net, ...)

        Dim ctlSize As Size = m_Control.Size

        Select Case sizeabletype
            Case CONTROL_SIZEABLE.UNKNOWN, CONTROL_SIZEABLE.DETERMINE
                'try to guess sizeable state by watching the control while changing its size
                Dim fsize As Size = m_Control.Size
                m_Control.Size = New Size(fsize.Width + 1, fsize.Height + 1)
                ' Restoring first lets a control that snaps to its own size report that size in
                ' fsize. Example: 300x200, set to 301x201, back to 300x200, then 301x201 again; if
                ' it stays 300x200 it is fixed.
                m_Control.Size = New Size(fsize.Width, fsize.Height)
                fsize = m_Control.Size
                m_Control.Size = New Size(fsize.Width + 1, fsize.Height + 1)

                If (fsize.Width = m_Control.Size.Width And fsize.Height = m_Control.Size.Height) Then
                    'obviously the control does not want to be manipulated in size
                    sizeabletype = CONTROL_SIZEABLE.FIXED
                Else
                    'it will be to control that is to be confronted with these methods anyway;
                    'it's up to the control how it treats these (how sizeable (dynamic) it is)
                    m_Control.Size = New Size(fsize.Width, fsize.Height)
                    sizeabletype = CONTROL_SIZEABLE.SIZEABLE
                End If

                'fix new size as 'default'
                ctlSize = m_Control.Size
        End Select

        Select Case sizeabletype
            Case CONTROL_SIZEABLE.FIXED
                ' A fixed control keeps its size, so the container scrolls instead of clipping it
                ' when made smaller.
                Me.AutoScrollMinSize = ctlSize
                Me.AutoScroll = True
            Case Else
                Me.AutoScroll = False
                'important to fill the container for correct scaling/sizing of the content
                m_Control.Dock = DockStyle.Fill
        End Select
        ' The container takes the control's size; the returned size lets the caller size the
        ' window.
        Me.Size = ctlSize

        Return ctlSize
    End Function

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
        Try
            ' Exceptions raised while the hosted control changes visibility are logged and not
            ' passed on.
            MyBase.OnVisibleChanged(e)
        Catch ex As Exception
            ShowData(PROT_INFO, "OnVisibleChanged Exception: " + ex.Message, Nothing, Nothing)
        End Try
    End Sub

End Class
