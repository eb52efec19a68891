Imports System.Runtime.InteropServices

''' <summary>
''' COM wrapper for payment control: each member forwards to an inherited ImplCTRLPAY method. ByRef
''' anomaly flags are passed as the caller's variables, so a flag set through a ByRef Impl parameter
''' reaches the caller.
''' </summary>
<Guid("F15CEBDA-3856-4506-BE19-78CA0D052CD6"), ClassInterface(ClassInterfaceType.None), ProgId("ZALDALIN.CTRLPAY")> Public Class CTRLPAY
    Inherits ImplCTRLPAY
    Implements _CTRLPAY
    Public Sub PostValidPayByTrustpair(p_strMode As String, p_strToken As String, p_strFilePath As String, p_strIdJob As String) Implements _CTRLPAY.PostValidPayByTrustpair
        ImplPostValidPayByTrustpair(p_strMode, p_strToken, p_strFilePath, p_strIdJob)
    End Sub

    Public Sub FollowValidPayByTrustpair(p_strMode As String, p_strToken As String, p_strResponseId As String, p_strIdJob As String) Implements _CTRLPAY.FollowValidPayByTrustpair
        ImplFollowValidPayByTrustpair(p_strMode, p_strToken, p_strResponseId, p_strIdJob)
    End Sub
    ''' <summary>
    ''' Returns the Impl result for the job id unchanged.
    ''' </summary>
    Public Function ResponseFlowByTrustpair(p_strIdJob As String) As String Implements _CTRLPAY.ResponseFlowByTrustpair
        Return ImplResponseFlowByTrustpair(p_strIdJob)
    End Function

    ''' <summary>
    ''' The job ids arrive as one string and are passed whole; any splitting is left to
    ''' ImplDeleteAfJob.
    ''' </summary>
    Public Sub DeleteAfJob(p_strListIdJob As String) Implements _CTRLPAY.DeleteAfJob
        ImplDeleteAfJob(p_strListIdJob)
    End Sub

    Public Sub CtrlTrn(p_strFileId As String, p_strCtrlPoint As String, ByRef p_blnFindAno As Boolean) Implements _CTRLPAY.CtrlTrn
        ' p_blnFindAno is not reset here, so it keeps its incoming value unless ImplCtrlTrn
        ' assigns it.
        ImplCtrlTrn(p_strFileId, p_strCtrlPoint, p_blnFindAno)
    End Sub

    Public Sub CtrlTrnByTrustpair(p_strMode As String, p_strToken As String, p_strFileId As String, ByRef p_blnFindAno As Boolean, p_strIdJob As String) Implements _CTRLPAY.CtrlTrnByTrustpair
        ImplCtrlTrnByTrustpair(p_strMode, p_strToken, p_strFileId, p_blnFindAno, p_strIdJob)
    End Sub
    Public Function FollowCtrlPayByTrustpair(p_strMode As String, p_strToken As String, p_strFileId As String, p_strIdJob As String, ByRef p_blnFindAno As Boolean, Optional p_blnLastFollow As Boolean = False) As Boolean Implements _CTRLPAY.FollowCtrlPayByTrustpair
        ' p_blnLastFollow defaults to False when omitted; the Boolean result and the anomaly flag
        ' both come from the Impl call.
        Return ImplFollowCtrlPayByTrustpair(p_strMode, p_strToken, p_strFileId, p_strIdJob, p_blnFindAno, p_blnLastFollow)
    End Function
    Public Sub CtrlTrnBySisId(p_strMode As String, p_strToken As String, p_strFileId As String, ByRef p_blnFindAno As Boolean, p_strIdJob As String) Implements _CTRLPAY.CtrlTrnBySisId
        ' Same argument shape as the other mode-and-token control method; only the Impl target
        ' differs.
        ImplCtrlTrnBySisId(p_strMode, p_strToken, p_strFileId, p_blnFindAno, p_strIdJob)
    End Sub

    Public Function FollowCtrlPayBySisId(p_strMode As String, p_strToken As String, p_strFileId As String, p_strIdJob As String, ByRef p_blnFindAno As Boolean, Optional p_blnLastFollow As Boolean = False) As Boolean Implements _CTRLPAY.FollowCtrlPayBySisId
        ' Mirrors the follow method above: the optional p_blnLastFollow is False by default, and
        ' the Boolean comes straight from ImplFollowCtrlPayBySisId.
        Return ImplFollowCtrlPayBySisId(p_strMode, p_strToken, p_strFileId, p_strIdJob, p_blnFindAno, p_blnLastFollow)
    End Function

    ''' <summary>
    ''' Write-only setters storing into inherited fields; a COM client cannot read any of them back.
    ''' </summary>
    Public WriteOnly Property EntityName As String Implements _CTRLPAY.EntityName
        Set(value As String)
            Entity_Name = value
        End Set
    End Property
    Public WriteOnly Property UserName As String Implements _CTRLPAY.UserName
        Set(value As String)
            User_Name = value
        End Set
    End Property
    Public WriteOnly Property DsnFi As String Implements _CTRLPAY.DsnFi
        Set(value As String)
            Dsn_Fi = value
        End Set
    End Property
    Public WriteOnly Property DsnFiType As Short Implements _CTRLPAY.DsnFiType
        Set(value As Short)
            Dsn_FiType = value
        End Set
    End Property
    Public WriteOnly Property DebugMode As Boolean Implements _CTRLPAY.DebugMode
        Set(value As Boolean)
            Debug = value
        End Set
    End Property

End Class
