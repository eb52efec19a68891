' Gives an RP object, itself a PAYMENT subclass, two sub-objects that are created lazily. Each
' receives RP's inherited settings on its first request and is then cached and returned as the
' same instance.
Imports System.Runtime.InteropServices
<Guid("683BFC1E-900E-468F-B16F-0DE0CAE4754B"), _
ClassInterface(ClassInterfaceType.None), ProgId("ZALDALIN.RP")> _
Public Class RP
    Inherits PAYMENT
    Implements _RP
    Private m_objRpObjectif As RPObjectif = Nothing
    Private m_objRpSchema As RPSchema = Nothing

    '///////////////////////
    Public Function RPObjectif() Implements _RP.RPObjectif
        ' Later changes to RP's settings do not reach an RPObjectif object already created here.
        If m_objRpObjectif Is Nothing Then
            m_objRpObjectif = New RPObjectif
            m_objRpObjectif.EntityName = EntityName
            m_objRpObjectif.UserName = UserName
            m_objRpObjectif.DsnFi = DsnFi
            m_objRpObjectif.DsnFiType = DsnFiType
            m_objRpObjectif.DbTO = DbTO
            m_objRpObjectif.DbSessionInstructions = DbSessionInstructions
        End If
        RPObjectif = m_objRpObjectif
    End Function
    ''' <summary>
    ''' Of the two, only the schema object also receives FullUserName.
    ''' </summary>
    Public Function RPSchema() Implements _RP.RPSchema
        If m_objRpSchema Is Nothing Then
            m_objRpSchema = New RPSchema
            m_objRpSchema.EntityName = EntityName
            m_objRpSchema.UserName = UserName
            m_objRpSchema.FullUserName = FullUserName
            m_objRpSchema.DsnFi = DsnFi
            m_objRpSchema.DsnFiType = DsnFiType
            m_objRpSchema.DbTO = DbTO
            m_objRpSchema.DbSessionInstructions = DbSessionInstructions
        End If
        RPSchema = m_objRpSchema
    End Function
End Class
