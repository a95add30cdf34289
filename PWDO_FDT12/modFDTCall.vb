' Wraps each outgoing FDT interface call to a DTM, BTM, channel or ActiveX control object so that
' exceptions from the called object do not reach the caller. Nearly every wrapper follows the same
' path. It sets a failure default and calls TraceFDTIn, which logs and raises the shared nesting
' counter. It then casts the object to the needed FDT interface and calls it inside Try. On an
' exception it fills errstr, usually reports it through ShowData with PROT_ERROR, and returns
' False, an empty string or Nothing. TraceFDTOut then logs the exit and lowers the counter, so
' FDTCallActive tells other code whether a traced FDT call is in progress. Because the casts sit
' inside the Try, an object lacking the interface fails like any other call instead of throwing.
Option Explicit On

Imports Jigfdt.Fdt100

Imports PWID

Module modFdtCall
    ''' <summary>
    ''' Number of wrapper calls that have passed TraceFDTIn but not yet TraceFDTOut. It is 0 when
    ''' idle. If a second wrapper runs while the first is still inside its DTM call, for example
    ''' from a callback, the count reaches 2, and each TraceFDTOut lowers it by one.
    ''' </summary>
    Dim m_FDTStackDepth As Integer = 0

    ''' <summary>
    ''' True while at least one traced FDT call is open, meaning the counter is 1 or more. Calls
    ''' traced through modDebug directly, as in SetChildrenAddresses, do not affect it.
    ''' </summary>
    Public ReadOnly Property FDTCallActive() As Boolean
        Get
            Return m_FDTStackDepth > 0
        End Get
    End Property

    ''' <summary>
    ''' Raises the counter before logging, so FDTCallActive is already True during the entry trace
    ''' and the DTM call. Each call must be matched by exactly one TraceFDTOut, or the counter stays
    ''' raised and FDTCallActive stays True after the call has ended.
    ''' </summary>
    Private Sub TraceFDTIn(ByVal text As String, Optional ByVal dest As PWID.IPACTwareProjectNode = Nothing)
        ' Interlocked keeps the increment atomic even if wrappers are entered from more than one
        ' thread.
        Threading.Interlocked.Increment(m_FDTStackDepth)
        modDebug.TraceFDTIn(text, dest)
    End Sub

    ''' <summary>
    ''' Counterpart of TraceFDTIn: it lowers the counter and logs the exit text, to which most
    ''' wrappers append the returned value. It is not Private, so code outside this module can call
    ''' it. A call without a matching TraceFDTIn takes the counter below zero, where FDTCallActive
    ''' reads False.
    ''' </summary>
    Sub TraceFDTOut(ByVal text As String, Optional ByVal dest As PWID.IPACTwareProjectNode = Nothing)
        Threading.Interlocked.Decrement(m_FDTStackDepth)
        modDebug.TraceFDTOut(text, dest)
    End Sub

    ''' <summary>
    ''' Calls IDtm.Config with userinfo and returns the DTM's Boolean. On success errstr is reset to
    ''' an empty string. On any exception, including a dtm that does not implement IDtm, errstr gets
    ''' the wrapped message, which is shown as PROT_ERROR for node, and the result is False.
    ''' </summary>
    Function Config(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As Object, ByVal userinfo As String, Optional ByRef errstr As String = "") As Boolean

        Config = False

        TraceFDTIn("IDtm->Config", node)
        Try
            With DirectCast(dtm, IDtm)
                Config = .Config(userinfo)
            End With
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IDtm->Config (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , node)
            Config = False
        End Try
        ' Runs on both paths because the Catch absorbs every exception from the call, which keeps
        ' the counter balanced. The trace records the final True or False.
        TraceFDTOut("IDtm->Config RETURN: " & Config.ToString(), node)
    End Function

    ''' <summary>
    ''' Picks the interface from the object's runtime type. An object implementing IBtm gets
    ''' IBtm.Environment, and any other object is cast to IDtm, so an object implementing both is
    ''' always treated as a BTM. Both branches pass systemtag and container unchanged and report
    ''' errors the same way.
    ''' </summary>
    Function Environment(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As Object, ByVal systemtag As String, ByVal container As IFdtContainer, Optional ByRef errstr As String = "") As Boolean

        Environment = False

        If TypeOf (dtm) Is IBtm Then

            TraceFDTIn("IBtm->Environment", node)
            Try
                Environment = DirectCast(dtm, IBtm).Environment(systemtag, container)
                errstr = ""
            Catch ex As Exception
                errstr = "Error in IBtm->Environment (" & ex.Message & ")"
                ShowData(PROT_ERROR, errstr, , node)
                Environment = False
            End Try
            TraceFDTOut("IBtm->Environment RETURN: " & Environment.ToString(), node)

        Else

            ' Reached for every object that is not an IBtm. If it also lacks IDtm, the cast throws
            ' inside the Try and the result is False.
            TraceFDTIn("IDtm->Environment", node)
            Try
                Environment = DirectCast(dtm, IDtm).Environment(systemtag, container)
                errstr = ""
            Catch ex As Exception
                errstr = "Error in IDtm->Environment (" & ex.Message & ")"
                ShowData(PROT_ERROR, errstr, , node)
                Environment = False
            End Try
            TraceFDTOut("IDtm->Environment RETURN: " & Environment.ToString(), node)

        End If
    End Function

    ''' <summary>
    ''' Returns the string from IDtm.GetFunctions for operationstate, or an empty string on failure.
    ''' Unlike most wrappers, the exit trace does not include the returned value.
    ''' </summary>
    Function GetFunctions(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As Object, ByVal operationstate As String, Optional ByRef errstr As String = "") As String

        GetFunctions = ""
        TraceFDTIn("IDtm->GetFunctions", node)
        Try
            GetFunctions = DirectCast(dtm, IDtm).GetFunctions(operationstate)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IDtm->GetFunctions (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , node)
            GetFunctions = ""
        End Try
        TraceFDTOut("IDtm->GetFunctions", node)

    End Function

    ''' <summary>
    ''' Calls IDtm.InitNew with devicetype, using the same result and errstr rules as Config.
    ''' </summary>
    Function InitNew(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As Object, ByVal devicetype As String, Optional ByRef errstr As String = "") As Boolean

        InitNew = False
        TraceFDTIn("IDtm->InitNew", node)
        Try
            InitNew = DirectCast(dtm, IDtm).InitNew(devicetype)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IDtm->InitNew (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , node)
            InitNew = False
        End Try
        TraceFDTOut("IDtm->InitNew RETURN: " & InitNew.ToString(), node)
    End Function

    ''' <summary>
    ''' Here dtm is already typed as IDtm, so no cast happens. A Nothing dtm throws on the call and
    ''' ends up as False. There is no default before the Try; the Boolean function result starts as
    ''' False and both paths set it.
    ''' </summary>
    Function InvokeFunctionRequest(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As IDtm, ByVal invokeid As String, ByVal functioncall As String, Optional ByRef errstr As String = "") As Boolean

        TraceFDTIn("IDtm->InvokeFunctionRequest", node)
        Try
            InvokeFunctionRequest = dtm.InvokeFunctionRequest(invokeid, functioncall)
            errstr = ""

        Catch ex As Exception
            errstr = "Error in IDtm->InvokeFunctionRequest (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , node)
            InvokeFunctionRequest = False
        End Try
        TraceFDTOut("IDtm->InvokeFunctionRequest RETURN: " & InvokeFunctionRequest.ToString(), node)
    End Function

    ''' <summary>
    ''' Returns the DTM's PrepareToDelete answer and clears errstr on success.
    ''' </summary>
    Function PrepareToDelete(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As Object, Optional ByRef errstr As String = "") As Boolean
        PrepareToDelete = False
        TraceFDTIn("IDtm->PrepareToDelete", node)
        Try
            PrepareToDelete = DirectCast(dtm, IDtm).PrepareToDelete
            errstr = ""
        Catch ex As Exception
            errstr = "Error in Dtm.PrepareToDelete (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , node)
            PrepareToDelete = False
        End Try
        TraceFDTOut("IDtm->PrepareToDelete RETURN: " & PrepareToDelete.ToString(), node)
    End Function

    ''' <summary>
    ''' In PrepareToRelease, PrepareToReleaseCommunication and ReleaseCommunication, errstr is
    ''' written only in the Catch. On success the caller's errstr keeps whatever value it held
    ''' before the call.
    ''' </summary>
    Function PrepareToRelease(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As Object, Optional ByRef errstr As String = "") As Boolean
        PrepareToRelease = False
        TraceFDTIn("IDtm->PrepareToRelease", node)
        Try
            PrepareToRelease = DirectCast(dtm, IDtm).PrepareToRelease()
        Catch ex As Exception
            errstr = "Error in Dtm.PrepareToRelease (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , node)
            PrepareToRelease = False
        End Try
        TraceFDTOut("IDtm->PrepareToRelease RETURN: " & PrepareToRelease.ToString(), node)
    End Function

    Function PrepareToReleaseCommunication(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As Object, Optional ByRef errstr As String = "") As Boolean
        PrepareToReleaseCommunication = False
        TraceFDTIn("IDtm->PrepareToReleaseCommunication", node)
        Try
            PrepareToReleaseCommunication = DirectCast(dtm, IDtm).PrepareToReleaseCommunication
        Catch ex As Exception
            errstr = "Error in Dtm.PrepareToReleaseCommunication. (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , node)
            PrepareToReleaseCommunication = False
        End Try
        TraceFDTOut("IDtm->PrepareToReleaseCommunication RETURN: " & PrepareToReleaseCommunication.ToString(), node)
    End Function

    ''' <summary>
    ''' Forwards the enabled flag to IDtm.PrivateDialogEnabled and returns the DTM's Boolean reply.
    ''' </summary>
    Function PrivateDialogEnabled(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As Object, ByVal enabled As Boolean, Optional ByRef errstr As String = "") As Boolean

        PrivateDialogEnabled = False
        TraceFDTIn("IDtm->PrivateDialogEnabled", node)
        Try
            PrivateDialogEnabled = DirectCast(dtm, IDtm).PrivateDialogEnabled(enabled)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IDtm->PrivateDialogEnabled (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , node)
            PrivateDialogEnabled = False
        End Try
        TraceFDTOut("IDtm->PrivateDialogEnabled RETURN: " & PrivateDialogEnabled.ToString(), node)
    End Function

    Function ReleaseCommunication(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As Object, Optional ByRef errstr As String = "") As Boolean
        ReleaseCommunication = False
        TraceFDTIn("IDtm->ReleaseCommunication", node)
        Try
            ReleaseCommunication = DirectCast(dtm, IDtm).ReleaseCommunication
        Catch ex As Exception
            errstr = "Error in Dtm.ReleaseCommunication. (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , node)
            ReleaseCommunication = False
        End Try
        TraceFDTOut("IDtm->ReleaseCommunication RETURN: " & ReleaseCommunication.ToString(), node)
    End Function

    ''' <summary>
    ''' Passes the communication object unchanged to IDtm.SetCommunication. False comes back both
    ''' when the DTM answers False and when the call or cast throws; errstr is empty only in the
    ''' first case.
    ''' </summary>
    Function SetCommunication(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As Object, ByVal communication As IFdtCommunication, Optional ByRef errstr As String = "") As Boolean
        SetCommunication = False
        TraceFDTIn("IDtm->SetCommunication", node)
        Try
            SetCommunication = DirectCast(dtm, IDtm).SetCommunication(communication)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IDtm->SetCommunication (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , node)
            SetCommunication = False
        End Try
        TraceFDTOut("IDtm->SetCommunication RETURN: " & SetCommunication.ToString(), node)
    End Function

    ''' <summary>
    ''' Passes languageid unchanged to IDtm.SetLanguage. The error text here begins with "Exception
    ''' in FDT call" rather than "Error in".
    ''' </summary>
    Function SetLanguage(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As Object, ByVal languageid As Integer, Optional ByRef errstr As String = "") As Boolean

        SetLanguage = False
        TraceFDTIn("IDtm->SetLanguage", node)
        Try
            SetLanguage = DirectCast(dtm, IDtm).SetLanguage(languageid)
            errstr = ""
        Catch ex As Exception
            errstr = "Exception in FDT call IDtm->SetLanguage. (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , node)
            SetLanguage = False
        End Try
        TraceFDTOut("IDtm->SetLanguage RETURN: " & SetLanguage.ToString(), node)
    End Function

#Region "IDtm2"
    ''' <summary>
    ''' IDtm2 variant of Environment that also passes frameInfo. dtm is typed IDtm2, so the caller
    ''' must have cast it already. Errors go to ShowData with Nothing instead of node, and the exit
    ''' trace omits the result.
    ''' </summary>
    Function Environment2(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As IDtm2, ByVal systemTag As String, ByVal container As IFdtContainer, ByVal frameInfo As String, Optional ByRef errstr As String = "") As Boolean
        Environment2 = False
        TraceFDTIn("IDtm2->Environment2", node)
        Try
            Environment2 = dtm.Environment2(systemTag, container, frameInfo)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IDtm2->Environment2 (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
            Environment2 = False
        End Try
        TraceFDTOut("IDtm2->Environment2", node)
    End Function

    ''' <summary>
    ''' Passes systemGuiLabel to IDtm2.SetSystemGuiLabel, with the same reporting as Environment2.
    ''' </summary>
    Function SetSystemGuiLabel(ByVal node As PWID.IPACTwareProjectNode, ByVal dtm As IDtm2, ByVal systemGuiLabel As String, Optional ByRef errstr As String = "") As Boolean
        SetSystemGuiLabel = False
        TraceFDTIn("IDtm2->SetSystemGuiLabel", node)
        Try
            SetSystemGuiLabel = dtm.SetSystemGuiLabel(systemGuiLabel)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IDtm2->SetSystemGuiLabel (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
            SetSystemGuiLabel = False
        End Try
        TraceFDTOut("IDtm2->SetSystemGuiLabel", node)
    End Function


#End Region


#Region "IDtmActiveXControl, IBtmActiveXControl"

    ''' <summary>
    ''' Initialises an ActiveX control object for a function call. If activexobj implements
    ''' IBtmActiveXControl that interface is used; otherwise it is cast to IDtmActiveXControl. Both
    ''' receive invokeid, functioncall and the dtm itself as the third argument. Errors are shown
    ''' with Nothing rather than projnod.
    ''' </summary>
    Function ActiveXControl_Init(ByVal projnod As PWID.IPACTwareProjectNode, ByVal dtm As IDtm, ByVal activexobj As Object, ByVal invokeid As String, ByVal functioncall As String, Optional ByRef errstr As String = "") As Boolean

        ActiveXControl_Init = False
        If TypeOf (activexobj) Is IBtmActiveXControl Then

            TraceFDTIn("IBtmActiveXControl->Init", projnod)
            Try
                ActiveXControl_Init = DirectCast(activexobj, IBtmActiveXControl).Init(invokeid, functioncall, dtm)
                errstr = ""
            Catch ex As Exception
                errstr = "Error in IBtmActiveXControl->Init (" & ex.Message & ")"
                ShowData(PROT_ERROR, errstr, , Nothing)
                ActiveXControl_Init = False
            End Try
            TraceFDTOut("IBtmActiveXControl->Init", projnod)

        Else

            TraceFDTIn("IDtmActiveXControl->Init", projnod)
            Try
                ActiveXControl_Init = DirectCast(activexobj, IDtmActiveXControl).Init(invokeid, functioncall, dtm)
                errstr = ""
            Catch ex As Exception
                errstr = "Error in IDtmActiveXControl->Init (" & ex.Message & ")"
                ShowData(PROT_ERROR, errstr, , Nothing)
                ActiveXControl_Init = False
            End Try
            TraceFDTOut("IDtmActiveXControl->Init", projnod)

        End If
    End Function

    ''' <summary>
    ''' Uses the same IBtmActiveXControl-first choice as ActiveXControl_Init and calls
    ''' PrepareToRelease on the control object.
    ''' </summary>
    Function ActiveXControl_PrepareToRelease(ByVal projnod As PWID.IPACTwareProjectNode, ByVal activexobj As Object, Optional ByRef errstr As String = "") As Boolean

        ActiveXControl_PrepareToRelease = False
        If TypeOf (activexobj) Is IBtmActiveXControl Then

            TraceFDTIn("IBtmActiveXControl->PrepareToRelease", projnod)
            Try
                ActiveXControl_PrepareToRelease = DirectCast(activexobj, IBtmActiveXControl).PrepareToRelease
                errstr = ""
            Catch ex As Exception
                errstr = "Error in IBtmActiveXControl->PrepareToRelease (" & ex.Message & ")"
                ShowData(PROT_ERROR, errstr, , Nothing)
                ActiveXControl_PrepareToRelease = False
            End Try
            TraceFDTOut("IBtmActiveXControl->PrepareToRelease", projnod)

        Else

            TraceFDTIn("IDtmActiveXControl->PrepareToRelease", projnod)
            Try
                ActiveXControl_PrepareToRelease = DirectCast(activexobj, IDtmActiveXControl).PrepareToRelease
                errstr = ""
            Catch ex As Exception
                errstr = "Error in IDtmActiveXControl->PrepareToRelease (" & ex.Message & ")"
                ShowData(PROT_ERROR, errstr, , Nothing)
                ActiveXControl_PrepareToRelease = False
            End Try
            TraceFDTOut("IDtmActiveXControl->PrepareToRelease", projnod)

        End If
    End Function

    ''' <summary>
    ''' Casts the DTM to IDtmActiveXInformation and asks for the ProgId string for funccallstr. On
    ''' failure errstr receives only the raw exception message, ShowData gets the wrapped text, and
    ''' the result is an empty string. errstr is not reset on success.
    ''' </summary>
    Function GetActiveXProgId(ByVal projnod As PWID.IPACTwareProjectNode, ByVal dtm As IDtm, ByVal funccallstr As String, Optional ByRef errstr As String = "") As String
        TraceFDTIn("IDtmActiveXInformation->GetActiveXProgId", projnod)
        Try
            GetActiveXProgId = DirectCast(dtm, IDtmActiveXInformation).GetActiveXProgId(funccallstr)
        Catch ex As Exception
            errstr = ex.Message
            ShowData(PROT_ERROR, "Exception in FDT call IDtmActiveXInformation->GetActiveXProgId. (" & errstr & ")",, Nothing)
            GetActiveXProgId = ""
        End Try
        TraceFDTOut("IDtmActiveXInformation->GetActiveXProgId", projnod)
    End Function

#End Region

#Region "IDtmChannel"

    ''' <summary>
    ''' Returns the channel collection of chobj. If chobj does not implement IDtmChannel, the method
    ''' returns Nothing at once with errstr empty and without tracing or touching the counter.
    ''' Nothing with an empty errstr therefore means "not a channel object", and Nothing with a
    ''' message means the call threw.
    ''' </summary>
    Friend Function GetChannels(ByVal projnod As PWID.IPACTwareProjectNode, ByVal chobj As Object, Optional ByRef errstr As String = "") As IFdtChannelCollection

        GetChannels = Nothing
        errstr = ""
        If (TypeOf (chobj) Is IDtmChannel) Then


            TraceFDTIn("IDtmChannel->GetChannels", projnod)
            Try
                GetChannels = DirectCast(chobj, IDtmChannel).GetChannels
            Catch ex As Exception
                errstr = ex.Message
                ShowData(PROT_ERROR, "Exception in FDT call IDtmChannel->GetChannels. (" & errstr & ")",, Nothing)
                GetChannels = Nothing
            End Try
            TraceFDTOut("IDtmChannel->GetChannels", projnod)

        End If
    End Function

    ''' <summary>
    ''' The channel at index (from 1) of a channel collection. Nothing, with errstr set, when the call
    ''' throws.
    ''' </summary>
    Friend Function Item(ByVal projnod As PWID.IPACTwareProjectNode, ByVal chcol As IFdtChannelCollection, ByVal index As Integer, Optional ByRef errstr As String = "") As IFdtChannel

        Item = Nothing
        errstr = ""
        TraceFDTIn("IFdtChannelCollection->Item", projnod)
        Try
            ' index goes to the collection unchecked. An index the collection rejects by throwing
            ' ends as Nothing with errstr set.
            Item = chcol.Item(index)
        Catch ex As Exception
            errstr = ex.Message
            ShowData(PROT_ERROR, "Exception in FDT call IFdtChannelCollection->Item. (" & errstr & ")",, Nothing)
        End Try
        TraceFDTOut("IFdtChannelCollection->Item", projnod)
    End Function

#End Region

#Region "IDtmApplication"

    ''' <summary>
    ''' Casts the IDtm to IDtmApplication and starts the application for invokeid and functioncall
    ''' with windowtitle. A DTM without IDtmApplication raises a cast exception that ends here as
    ''' False, whereas ExitApplication tests the type before calling.
    ''' </summary>
    Function StartApplication(ByVal projnod As PWID.IPACTwareProjectNode, ByVal dtm As IDtm, ByVal invokeid As String, ByVal functioncall As String, ByVal windowtitle As String, Optional ByRef errstr As String = "") As Boolean

        StartApplication = False

        TraceFDTIn("IDtmApplication->StartApplication", projnod)
        Try
            StartApplication = DirectCast(dtm, IDtmApplication).StartApplication(invokeid, functioncall, windowtitle)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IDtmApplication->StartApplication (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
            StartApplication = False
        End Try
        TraceFDTOut("IDtmApplication->StartApplication", projnod)

    End Function

#End Region


#Region "IDtmInformation"
    ''' <summary>
    ''' Returns the information string from IBtmInformation when dtm implements it, otherwise from
    ''' IDtmInformation. Both branches report failures under the IDtmInformation name, put only the
    ''' raw message into errstr and return an empty string. errstr is untouched on success.
    ''' </summary>
    Function GetInformation(ByVal projnod As PWID.IPACTwareProjectNode, ByVal dtm As IDtm, Optional ByRef errstr As String = "") As String

        GetInformation = ""
        If TypeOf (dtm) Is IBtmInformation Then

            TraceFDTIn("IBtmInformation->GetInformation", projnod)
            Try
                GetInformation = DirectCast(dtm, IBtmInformation).GetInformation
            Catch ex As Exception
                errstr = ex.Message
                ShowData(PROT_ERROR, "Exception in FDT call IDtmInformation->GetInformation. (" & errstr & ")",, Nothing)
                GetInformation = ""
            End Try
            TraceFDTOut("IBtmInformation->GetInformation", projnod)
        Else
            TraceFDTIn("IDtmInformation->GetInformation", projnod)
            Try
                GetInformation = DirectCast(dtm, IDtmInformation).GetInformation
            Catch ex As Exception
                errstr = ex.Message
                ShowData(PROT_ERROR, "Exception in FDT call IDtmInformation->GetInformation. (" & errstr & ")",, Nothing)
                GetInformation = ""
            End Try
            TraceFDTOut("IDtmInformation->GetInformation", projnod)
        End If

    End Function

#End Region


#Region "IFdtDeviceIdentification"
    ''' <summary>
    ''' Casts the IDtm to IDtmInformation2 and forwards request and protid. An empty result can mean
    ''' the DTM returned nothing or the call failed. Because success does not reset errstr, the two
    ''' cases can be told apart only if the caller cleared errstr first.
    ''' </summary>
    Function GetDeviceIdentificationInformation(ByVal projnod As IPACTwareProjectNode, ByVal dtm As IDtm, ByVal request As String, ByVal protid As String, Optional ByRef errstr As String = "") As String

        GetDeviceIdentificationInformation = ""
        TraceFDTIn("IDtmInformation2->GetDeviceIdentificiationInformation", projnod)
        Try
            GetDeviceIdentificationInformation = DirectCast(dtm, IDtmInformation2).GetDeviceIdentificationInformation(request, protid)
        Catch ex As Exception
            errstr = ex.Message
            ShowData(PROT_ERROR, "Exception in FDT call IDtmInformation2->GetDeviceIdentificiationInformation. (" & errstr & ")",, Nothing)
            GetDeviceIdentificationInformation = ""
        End Try
        TraceFDTOut("IDtmInformation2->GetDeviceIdentificiationInformation", projnod)

    End Function

#End Region

#Region "IDtmOnlineParameter"
    ''' <summary>
    ''' Passes invokeid and parameterpath to IDtmOnlineParameter.UploadRequest; the invoke id also
    ''' appears in the entry trace text. The three IDtmOnlineParameter wrappers do not call
    ''' ShowData, so a failure shows only as False plus errstr, and errstr is not cleared on
    ''' success.
    ''' </summary>
    Function UploadRequest(ByVal projnod As PWID.IPACTwareProjectNode, ByVal dtm As Object, ByVal invokeid As String, ByVal parameterpath As String, Optional ByRef errstr As String = "") As Boolean

        UploadRequest = False
        TraceFDTIn("IDtmOnlineParameter->UploadRequest InvokeId = " & invokeid, projnod)
        Try
            UploadRequest = DirectCast(dtm, IDtmOnlineParameter).UploadRequest(invokeid, parameterpath)
        Catch ex As Exception
            errstr = "Error in IDtmOnlineParameter->UploadRequest. (" & ex.Message & ")"
            UploadRequest = False
        End Try
        TraceFDTOut("IDtmOnlineParameter->UploadRequest RETURN: " & UploadRequest.ToString(), projnod)
    End Function

    ''' <summary>
    ''' Same as UploadRequest but calls DownloadRequest. Here dtm is typed IDtm and cast to
    ''' IDtmOnlineParameter inside the Try.
    ''' </summary>
    Function DownloadRequest(ByVal projnod As PWID.IPACTwareProjectNode, ByVal dtm As IDtm, ByVal invokeid As String, ByVal parameterpath As String, Optional ByRef errstr As String = "") As Boolean

        DownloadRequest = False
        TraceFDTIn("IDtmOnlineParameter->DownloadRequest InvokeId = " & invokeid, projnod)
        Try
            DownloadRequest = DirectCast(dtm, IDtmOnlineParameter).DownloadRequest(invokeid, parameterpath)
        Catch ex As Exception
            errstr = "Error in IDtmOnlineParameter->DownloadRequest. (" & ex.Message & ")"
            DownloadRequest = False
        End Try
        TraceFDTOut("IDtmOnlineParameter->DownloadRequest RETURN: " & DownloadRequest.ToString(), projnod)
    End Function

    ''' <summary>
    ''' Passes invokeid unchanged to IDtmOnlineParameter.CancelAction, with the same reporting as
    ''' UploadRequest.
    ''' </summary>
    Function CancelAction(ByVal projnod As PWID.IPACTwareProjectNode, ByVal dtm As Object, ByVal invokeid As String, Optional ByRef errstr As String = "") As Boolean

        CancelAction = False
        TraceFDTIn("IDtmOnlineParameter->CancelAction", projnod)
        Try
            CancelAction = DirectCast(dtm, IDtmOnlineParameter).CancelAction(invokeid)
        Catch ex As Exception
            errstr = "Error in IDtmOnlineParameter->CancelAction. (" & ex.Message & ")"
            CancelAction = False
        End Try
        TraceFDTOut("IDtmOnlineParameter->CancelAction RETURN: " & CancelAction.ToString(), projnod)
    End Function

#End Region

#Region "IDtmParameter"
    ''' <summary>
    ''' Reads the parameter string for parameterpath through IDtmParameter. Returns an empty string
    ''' on failure and clears errstr on success.
    ''' </summary>
    Function GetParameters(ByVal projnode As PWID.IPACTwareProjectNode, ByVal dtm As Object, ByVal parameterpath As String, Optional ByRef errstr As String = "") As String
        GetParameters = ""
        TraceFDTIn("IDtmParameter->GetParameters", projnode)
        Try
            GetParameters = DirectCast(dtm, IDtmParameter).GetParameters(parameterpath)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IDtmParameter->GetParameters (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
            GetParameters = ""
        End Try
        TraceFDTOut("IDtmParameter->GetParameters", projnode)
    End Function

    ''' <summary>
    ''' Writes xmldoc for parameterpath through IDtmParameter.SetParameters and returns the DTM's
    ''' Boolean. dtm is typed IDtm but still cast inside the Try.
    ''' </summary>
    Function SetParameters(ByVal projnode As PWID.IPACTwareProjectNode, ByVal dtm As IDtm, ByVal parameterpath As String, ByVal xmldoc As String, Optional ByRef errstr As String = "") As Boolean
        SetParameters = False
        TraceFDTIn("IDtmParameter->SetParameters", projnode)
        Try
            SetParameters = DirectCast(dtm, IDtmParameter).SetParameters(parameterpath, xmldoc)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IDtmParameter->SetParameters (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
            SetParameters = False
        End Try
        TraceFDTOut("IDtmParameter->SetParameters", projnode)
    End Function

#End Region

#Region "IFdtCommunication"

    ''' <summary>
    ''' Returns the protocol string of an object cast to IFdtCommunication, clearing errstr first.
    ''' The default is an empty string, but the Catch sets Nothing. A failed call therefore returns
    ''' Nothing, not "", and errstr holds the raw message.
    ''' </summary>
    Friend Function GetSupportedProtocols(ByVal projnod As PWID.IPACTwareProjectNode, ByVal chobj As Object, Optional ByRef errstr As String = "") As String
        GetSupportedProtocols = ""
        errstr = ""
        TraceFDTIn("IFdtCommunication->GetSupportedProtocols", projnod)
        Try
            GetSupportedProtocols = DirectCast(chobj, IFdtCommunication).GetSupportedProtocols
        Catch ex As Exception
            errstr = ex.Message
            ShowData(PROT_ERROR, "Exception in FDT call IFdtCommunication->GetSupportedProtocols. (" & errstr & ")",, Nothing)
            GetSupportedProtocols = Nothing
        End Try
        TraceFDTOut("IFdtCommunication->GetSupportedProtocols", projnod)
    End Function

#End Region

#Region "IFdtChannel"

    ''' <summary>
    ''' Same shape as GetSupportedProtocols, for IFdtChannel.GetChannelPath: the default is an empty
    ''' string and a failure returns Nothing.
    ''' </summary>
    Friend Function GetChannelPath(ByVal projnod As PWID.IPACTwareProjectNode, ByVal chobj As Object, Optional ByRef errstr As String = "") As String

        GetChannelPath = ""
        errstr = ""
        TraceFDTIn("IFdtChannel->GetChannelPath", projnod)
        Try
            GetChannelPath = DirectCast(chobj, IFdtChannel).GetChannelPath
        Catch ex As Exception
            errstr = ex.Message
            ShowData(PROT_ERROR, "Exception in FDT call IFdtChannel->GetChannelPath. (" & errstr & ")",, Nothing)
            GetChannelPath = Nothing
        End Try
        TraceFDTOut("IFdtChannel->GetChannelPath", projnod)
    End Function

#End Region

#Region "IFdtChannelActiveXInformation"

    ''' <summary>
    ''' Casts the channel to IFdtChannelActiveXInformation and asks for the ProgId for funccallstr.
    ''' Returns an empty string on failure; errstr holds the raw message and is not reset on
    ''' success.
    ''' </summary>
    Function GetChannelActiveXProgId(ByVal projnod As PWID.IPACTwareProjectNode, ByVal chobj As IFdtChannel, ByVal funccallstr As String, Optional ByRef errstr As String = "") As String
        GetChannelActiveXProgId = ""
        TraceFDTIn("IFdtChannelActiveXInformation->GetChannelActiveXProgId", projnod)
        Try
            GetChannelActiveXProgId = DirectCast(chobj, IFdtChannelActiveXInformation).GetChannelActiveXProgId(funccallstr)
        Catch ex As Exception
            errstr = ex.Message
            ShowData(PROT_ERROR, "Exception in FDT call IFdtChannelActiveXInformation->GetChannelActiveXProgId. (" & errstr & ")",, Nothing)
            GetChannelActiveXProgId = ""
        End Try
        TraceFDTOut("IFdtChannelActiveXInformation->GetChannelActiveXProgId", projnod)
    End Function

    ''' <summary>
    ''' Returns the channel's function string for operationstate. On failure the Catch leaves the
    ''' empty-string default from the first line in place.
    ''' </summary>
    Function GetChannelFunctions(ByVal projnod As PWID.IPACTwareProjectNode, ByVal chobj As IFdtChannel, ByVal operationstate As String, Optional ByRef errstr As String = "") As String

        GetChannelFunctions = ""
        TraceFDTIn("IFdtChannelActiveXInformation->GetChannelFunctions", projnod)
        Try
            GetChannelFunctions = DirectCast(chobj, IFdtChannelActiveXInformation).GetChannelFunctions(operationstate)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IFdtChannelActiveXInformation->GetChannelFunctions (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
        End Try
        TraceFDTOut("IFdtChannelActiveXInformation->GetChannelFunctions", projnod)
    End Function


#End Region

#Region "IFdtChannelActiveXControl"


    ''' <summary>
    ''' Initialises a channel ActiveX control with invokeid and the channel object. There is no BTM
    ''' branch here, unlike ActiveXControl_Init.
    ''' </summary>
    Function IFdtChannelActiveXControl_Init(ByVal projnod As PWID.IPACTwareProjectNode, ByVal activexobj As Object, ByVal invokeid As String, ByVal chobj As IFdtChannel, Optional ByRef errstr As String = "") As Boolean
        IFdtChannelActiveXControl_Init = False
        TraceFDTIn("IFdtChannelActiveXControl->Init", projnod)
        Try
            IFdtChannelActiveXControl_Init = DirectCast(activexobj, IFdtChannelActiveXControl).Init(invokeid, chobj)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IFdtChannelActiveXControl->Init (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
            IFdtChannelActiveXControl_Init = False
        End Try
        TraceFDTOut("IFdtChannelActiveXControl->Init", projnod)
    End Function

    ''' <summary>
    ''' Calls PrepareToRelease on a channel ActiveX control; an object without
    ''' IFdtChannelActiveXControl ends as False.
    ''' </summary>
    Function IFdtChannelActiveXControl_PrepareToRelease(ByVal projnod As PWID.IPACTwareProjectNode, ByVal activexobj As Object, Optional ByRef errstr As String = "") As Boolean
        IFdtChannelActiveXControl_PrepareToRelease = False
        TraceFDTIn("IFdtChannelActiveXControl->PrepareToRelease", projnod)
        Try
            IFdtChannelActiveXControl_PrepareToRelease = DirectCast(activexobj, IFdtChannelActiveXControl).PrepareToRelease
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IFdtChannelActiveXControl->PrepareToRelease (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
            IFdtChannelActiveXControl_PrepareToRelease = False
        End Try
        TraceFDTOut("IFdtChannelActiveXControl->PrepareToRelease", projnod)
    End Function

#End Region

#Region "IFdtChannelActiveXControl2"

    ''' <summary>
    ''' Calls Init2, which also passes functioncall. The object must implement
    ''' IFdtChannelActiveXControl2, or the cast fails and the result is False.
    ''' </summary>
    Function IFdtChannelActiveXControl2_Init2(ByVal projnod As PWID.IPACTwareProjectNode, ByVal activexobj As Object, ByVal invokeid As String, ByVal functioncall As String, ByVal chobj As IFdtChannel, Optional ByRef errstr As String = "") As Boolean
        IFdtChannelActiveXControl2_Init2 = False
        TraceFDTIn("IFdtChannelActiveXControl2->Init2", projnod)
        Try
            IFdtChannelActiveXControl2_Init2 = DirectCast(activexobj, IFdtChannelActiveXControl2).Init2(invokeid, functioncall, chobj)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IFdtChannelActiveXControl2->Init2 (" & ex.Message & ")"
            ShowData(PROT_ERROR,errstr,, Nothing)
            IFdtChannelActiveXControl2_Init2 = False
        End Try
        TraceFDTOut("IFdtChannelActiveXControl2->Init2", projnod)
    End Function

#End Region

#Region "IFdtChannelSubTopology"

    ''' <summary>
    ''' Asks the channel, cast to IFdtChannelSubTopology, whether the child with childsystemtag may
    ''' be removed. False with an empty errstr means the channel refused; False with a message means
    ''' the call failed.
    ''' </summary>
    Function ValidateRemoveChild(ByVal projnod As PWID.IPACTwareProjectNode, ByVal communication As Object, ByVal childsystemtag As String, Optional ByRef errstr As String = "") As Boolean
        ValidateRemoveChild = False
        TraceFDTIn("IFdtChannelSubTopology->ValidateRemoveChild", projnod)

        Try
            ValidateRemoveChild = DirectCast(communication, IFdtChannelSubTopology).ValidateRemoveChild(childsystemtag)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IFdtChannelSubTopology->ValidateRemoveChild (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr,,Nothing)
            ValidateRemoveChild = False
        End Try

        TraceFDTOut("IFdtChannelSubTopology->ValidateRemoveChild",projnod)
    End Function

    ''' <summary>
    ''' Counterpart of ValidateRemoveChild for adding a child, with the same False/errstr rule.
    ''' </summary>
    Function ValidateAddChild(ByVal projnod As PWID.IPACTwareProjectNode, ByVal communication As Object, ByVal childsystemtag As String, Optional ByRef errstr As String = "") As Boolean
        ValidateAddChild = False
        TraceFDTIn("IFdtChannelSubTopology->ValidateAddChild", projnod)
        Try
            ValidateAddChild = DirectCast(communication, IFdtChannelSubTopology).ValidateAddChild(childsystemtag)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IFdtChannelSubTopology->ValidateAddChild (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
            ValidateAddChild = False
        End Try
        TraceFDTOut("IFdtChannelSubTopology->ValidateAddChild", projnod)
    End Function

    ''' <summary>
    ''' Tells the channel that the child was added. As a Sub it has no result, so errstr, cleared on
    ''' success, is the only sign of failure.
    ''' </summary>
    Sub OnAddChild(ByVal projnod As PWID.IPACTwareProjectNode, ByVal communication As Object, ByVal childsystemtag As String, Optional ByRef errstr As String = "")
        TraceFDTIn("IFdtChannelSubTopology->OnAddChild", projnod)
        Try
            DirectCast(communication, IFdtChannelSubTopology).OnAddChild(childsystemtag)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IFdtChannelSubTopology->OnAddChild (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
        End Try
        TraceFDTOut("IFdtChannelSubTopology->OnAddChild", projnod)
    End Sub

    ''' <summary>
    ''' Counterpart of OnAddChild for a removed child, with the same reporting.
    ''' </summary>
    Sub OnRemoveChild(ByVal projnod As PWId.IPACTwareProjectNode, ByVal communication As Object, ByVal childsystemtag As String, Optional ByRef errstr As String = "")
        TraceFDTIn("IFdtChannelSubTopology->OnRemoveChild", projnod)
        Try
            DirectCast(communication, IFdtChannelSubTopology).OnRemoveChild(childsystemtag)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IFdtChannelSubTopology->OnRemoveChild (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
        End Try
        TraceFDTOut("IFdtChannelSubTopology->OnRemoveChild", projnod)
    End Sub

    ''' <summary>
    ''' Passes invokeid to the channel's ScanRequest and returns its Boolean. On failure the False
    ''' default from the first line remains.
    ''' </summary>
    Function ScanRequest(ByVal projnod As PWID.IPACTwareProjectNode, ByVal communication As Object, ByVal invokeid As String, Optional ByRef errstr As String = "") As Boolean
        ScanRequest = False
        TraceFDTIn("IFdtChannelSubTopology->ScanRequest", projnod)
        Try
            ScanRequest = DirectCast(communication, IFdtChannelSubTopology).ScanRequest(invokeid)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IFdtChannelSubTopology->ScanRequest (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
        End Try
        TraceFDTOut("IFdtChannelSubTopology->ScanRequest", projnod)
    End Function
#End Region

#Region "IFdtChannelSubTopology2"
    ''' <summary>
    ''' Passes devicelist to the IFdtChannelSubTopology2 method, spelled SetChildrenAdresses, and
    ''' returns its string. Tracing goes straight to modDebug, so this call leaves the nesting
    ''' counter and FDTCallActive unchanged. The entry trace appends devicelist directly after the
    ''' method name with no separator.
    ''' </summary>
    Function SetChildrenAddresses(ByVal node As PWID.IPACTwareProjectNode, ByVal topology As IFdtChannelSubTopology2, ByVal devicelist As String, Optional ByRef errstr As String = "") As String
        SetChildrenAddresses = ""
        modDebug.TraceFDTIn("IFdtChannelSubTopology2->SetChildrenAddressesDEVICELIST: " & devicelist, node)
        Try
            SetChildrenAddresses = topology.SetChildrenAdresses(devicelist)
            errstr = ""
            ' A Nothing reply becomes an empty string, so callers always get a string and the
            ' ToString in the exit trace, which runs outside the Try, cannot fail on Nothing.
            If SetChildrenAddresses Is Nothing Then SetChildrenAddresses = ""
        Catch ex As Exception
            errstr = "Error in IFdtChannelSubTopology2->SetChildrenAddresses(" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , node)
            SetChildrenAddresses = ""
        End Try
        modDebug.TraceFDTOut("IFdtChannelSubTopology2->SetChildrenAddresses RETURN: " & SetChildrenAddresses.ToString(), node)

    End Function

#End Region

#Region "IFdtEvents"

    ''' <summary>
    ''' Tells the dtm through IFdtEvents that a child's parameters changed. As a Sub, only errstr
    ''' reports failure.
    ''' </summary>
    Sub OnChildParameterChanged(ByVal projnod As PWId.IPACTwareProjectNode,ByVal dtm As Object, ByVal childsystemtag As String, Optional ByRef errstr As String = "")
        TraceFDTIn("IFdtEvents->OnChildParameterChanged", projnod)
        Try
            DirectCast(dtm,IFdtEvents).OnChildParameterChanged(childsystemtag)
            errstr = ""
        Catch ex As Exception
            errstr = "Error in IFdtEvents->OnChildParameterChanged (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr,,Nothing)
        End Try
        TraceFDTOut("IFdtEvents->OnChildParameterChanged", projnod)
    End Sub

#End Region

#Region "IDtmApplication"

    ''' <summary>
    ''' Calls ExitApplication for invokeid. It tests for IDtmApplication first. Without it, the
    ''' error is shown but errstr stays empty, the result is False, and no trace or counter change
    ''' happens. The invoke id goes through modFDT12Utils.RemoveBraces before the call, while
    ''' StartApplication forwards its id unchanged.
    ''' </summary>
    Friend Function ExitApplication(ByVal projnod As PWId.IPACTwareProjectNode,ByVal dtm As Object, ByVal invokeid As String, Optional ByRef errstr As String = "") As Boolean

        ExitApplication = False
        errstr = ""
        If TypeOf (dtm)Is IDtmApplication Then

            TraceFDTIn("IDtmApplication->ExitApplication", projnod)
            Try
                ExitApplication = DirectCast(dtm, IDtmApplication).ExitApplication(modFDT12Utils.RemoveBraces(invokeid))
            Catch ex As Exception
                errstr = ex.Message
                ShowData(PROT_ERROR,"Exception in FDT call IDtmApplication->ExitApplication. (" & errstr & ")",, Nothing)
                ExitApplication = False
            End Try
            TraceFDTOut("IDtmApplication->ExitApplication", projnod)

        Else 
            ShowData(PROT_ERROR, "Dtm does not support IDTMApplication",,Nothing)
        End If
    End Function

#End Region

#Region "IDtmSingleDeviceDataAccess"

    Friend Function ItemListRequest(ByVal projnod As PWID.IPACTwareProjectNode,ByVal dtm As Object, ByVal invokeid As String, Optional ByRef errstr As String = "") As Boolean
        ' Starts as True and reads no return value from the call, so the result is True whenever
        ' ItemListRequest does not throw. It shows only that the request was passed on without an
        ' exception.
        ItemListRequest = True
        TraceFDTIn("IDtmSingleDeviceDataAccess->ItemListRequest InvokeId = " & invokeid, projnod)
        Try
            DirectCast(dtm, IDtmSingleDeviceDataAccess).ItemListRequest(invokeid)
        Catch ex As Exception
            errstr = "Error in IDtmSingleDeviceDataAccess->ItemListRequest (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
            ItemListRequest = False
        End Try
        TraceFDTOut("IDtmSingleDeviceDataAccess->ItemListRequest", projnod)
    End Function

    Friend Function ReadRequest(ByVal projnod As PWID.IPACTwareProjectNode,ByVal dtm As Object, ByVal invokeid As String, ByVal itemSelectionListXml As String, Optional ByRef errstr As String = "") As Boolean
        ' Same rule as ItemListRequest: True unless ReadRequest throws. itemSelectionListXml is
        ' passed on unchanged.
        ReadRequest=True
        TraceFDTIn("IDtmSingleDeviceDataAccess->ReadRequest InvokeId = " & invokeid, projnod)
        Try
            DirectCast(dtm, IDtmSingleDeviceDataAccess).ReadRequest(invokeid, itemSelectionListXml)
        Catch ex As Exception
            errstr = "Error in IDtmSingleDeviceDataAccess->ReadRequest (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, , Nothing)
            ReadRequest=False
        End Try
        TraceFDTOut("IDtmSingleDeviceDataAccess->ReadRequest", projnod)
    End Function

    Friend Function CancelDiagnosisRequest(ByVal projnod As PWID.IPACTwareProjectNode,ByVal dtm As Object, ByVal invokeid As String, Optional ByRef errstr As String = "") As Boolean
        ' The True default is overwritten on both paths. The result is the Boolean from
        ' IDtmSingleDeviceDataAccess.CancelRequest, or False on an exception. The traces name
        ' CancelRequest rather than this wrapper.
        CancelDiagnosisRequest=True
        TraceFDTIn("IDtmSingleDeviceDataAccess->CancelRequest InvokeId = " & invokeid, projnod)
        Try
            CancelDiagnosisRequest=DirectCast(dtm, IDtmSingleDeviceDataAccess).CancelRequest(invokeid)
        Catch ex As Exception
            errstr="Error in IDtmSingleDeviceDataAccess->CancelRequest (" & ex.Message & ")"
            ShowData(PROT_ERROR,errstr ,,Nothing)
            CancelDiagnosisRequest=False
        End Try
        TraceFDTOut("IDtmSingleDeviceDataAccess->CancelRequest", projnod)
    End Function

#End Region

#Region "PropertyBag"

    ''' <summary>
    ''' Serialises the wrapped DTM into a byte array. There is no Catch here, so an exception from
    ''' Save reaches the caller. Returns Nothing if the DTM supports neither persistence interface.
    ''' </summary>
    Function SaveRequest(ByVal projnod As PWID.IPACTwareProjectNode, ByVal dtmwrapper As clsFdtDtm, Optional ByRef errstr As String = "") As Byte()

        SaveRequest = Nothing
        TraceFDTIn("PropertyBag->SaveRequest", projnod)
        ' The Try has only a Finally. The exit trace and counter decrement run even when Save
        ' throws, and the exception then continues to the caller.
        Try
            ' The MemoryStream collects the bytes, and clsComStream wraps it as the stream handed
            ' to Save. Both are disposed when the Using blocks end.
            Using ms As IO.MemoryStream = New IO.MemoryStream
                Using cst As clsComStream = New clsComStream(ms)
                    Dim dtmcom As Object = dtmwrapper.FdtDtm
                    ' UCOMIPersistStreamInit is tested first, so an object implementing both
                    ' persistence interfaces is saved through it.
                    If TypeOf (dtmcom) Is Jigfdt.COMInterop.UCOMIPersistStreamInit Then
                        Dim ips As Jigfdt.COMInterop.UCOMIPersistStreamInit = CType(dtmcom, Jigfdt.COMInterop.UCOMIPersistStreamInit)
                        ips.Save(cst, True)
                        ' ToArray copies whatever Save wrote into ms, so a Save that writes
                        ' nothing gives an empty array, not Nothing.
                        SaveRequest = ms.ToArray()
                    ElseIf TypeOf (dtmcom) Is Jigfdt.COMInterop.UCOMIPersistPropertyBag Then
                        Dim ppb As Jigfdt.COMInterop.UCOMIPersistPropertyBag = CType(dtmcom, Jigfdt.COMInterop.UCOMIPersistPropertyBag)
                        ppb.Save(cst, True, True)
                        ' In this branch the wrapper stream is disposed before the bytes are read.
                        ' ms stays open until the outer Using ends, so ToArray still returns the
                        ' written data.
                        cst.Dispose()
                        SaveRequest = ms.ToArray()
                    End If

                End Using
            End Using
        Finally
            TraceFDTOut("PropertyBag->SaveRequest", projnod)
        End Try
    End Function

#End Region
End Module
