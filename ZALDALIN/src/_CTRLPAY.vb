' Declares a dispatch-only COM interface of nine calls and five write-only settings. Several calls
' pair up with matching parameters. A post sub and a follow sub both take a mode, a token and a
' job id. Two control subs are each matched by a follow function with the same mode, token, file
' id, job id and ByRef Boolean p_blnFindAno. That flag is ByRef in all five control calls, so the
' callee can set it for the caller to test afterwards.
Imports ZALDALIN.DTSCOMMONPAY
Imports DTSTOOLSCLIENT
Imports ZALDALIN.DTSSYNCDATA
Imports DTSCOMMONENTSLIBS
Imports DTSCOMMONENTSLIBS.DTSMGTSYSLIBS
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices


<Guid("5C22C968-364D-401A-BD40-4B9FCBDA9620")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface _CTRLPAY

#Region "+++ Interface Functions"
        ''' <summary>
        ''' The post and follow subs differ only in their third argument: a file path here, a
        ''' response id in the follow sub.
        ''' </summary>
        <DispId(1)> _
        Sub PostValidPayByTrustpair(ByVal p_strMode As String _
                                  , ByVal p_strToken As String _
                                  , ByVal p_strFilePath As String _
                                  , ByVal p_strIdJob As String _
                                  )
        <DispId(2)> _
        Sub FollowValidPayByTrustpair(ByVal p_strMode As String _
                              , ByVal p_strToken As String _
                              , ByVal p_strResponseId As String _
                                  , ByVal p_strIdJob As String _
                              )
        <DispId(3)> _
        Function ResponseFlowByTrustpair(p_strIdJob As String) As String
        <DispId(4)> _
        Sub DeleteAfJob(p_strListIdJob As String)
        <DispId(5)> _
        Sub CtrlTrn(ByVal p_strFileId As String, ByVal p_strCtrlPoint As String, ByRef p_blnFindAno As Boolean)
        <DispId(6)> _
        Sub CtrlTrnByTrustpair(ByVal p_strMode As String, ByVal p_strToken As String, ByVal p_strFileId As String, ByRef p_blnFindAno As Boolean, ByVal p_strIdJob As String)
        ''' <summary>
        ''' Callers that omit p_blnLastFollow send False. The Boolean result is separate from
        ''' p_blnFindAno, which the function can also set.
        ''' </summary>
        <DispId(7)> _
        Function FollowCtrlPayByTrustpair(ByVal p_strMode As String _
                                  , ByVal p_strToken As String _
                                  , ByVal p_strFileId As String _
                                  , ByVal p_strIdJob As String _
                                  , ByRef p_blnFindAno As Boolean _
                                  , Optional ByVal p_blnLastFollow As Boolean = False _
                                  ) As Boolean
        ''' <summary>
        ''' This sub and its follow function repeat the signatures at DispIds 6 and 7 exactly. A
        ''' late-bound caller chooses between the two pairs only by name or DispId.
        ''' </summary>
        <DispId(8)> _
        Sub CtrlTrnBySisId(ByVal p_strMode As String, ByVal p_strToken As String, ByVal p_strFileId As String, ByRef p_blnFindAno As Boolean, ByVal p_strIdJob As String)
        <DispId(9)> _
        Function FollowCtrlPayBySisId(ByVal p_strMode As String _
                                  , ByVal p_strToken As String _
                                  , ByVal p_strFileId As String _
                                  , ByVal p_strIdJob As String _
                                  , ByRef p_blnFindAno As Boolean _
                                  , Optional ByVal p_blnLastFollow As Boolean = False _
                                  ) As Boolean
#End Region

#Region "+++ Interface Properties"

        ''' <summary>
        ''' Property DispIds begin at 104, above the function range of 1 to 9.
        ''' </summary>
        <DispId(104)> _
        WriteOnly Property EntityName() As String
        <DispId(105)> _
        WriteOnly Property UserName() As String
        <DispId(106)> _
        WriteOnly Property DsnFi() As String
        <DispId(107)> _
        WriteOnly Property DsnFiType() As Int16
        <DispId(108)> _
        WriteOnly Property DebugMode() As Boolean

#End Region

    End Interface
