' COM-facing wrapper that forwards each _WORKFLOW member to the inherited ImplWORKFLOW:
' CountInactive returns ImplCountInactive's result, and both write-only properties store into base
' fields.
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None generates no class interface, so COM clients reach these members only
''' through _WORKFLOW.
''' </summary>
<Guid("74CEE453-13B0-48CE-B567-F4714AAAFBF3"), ClassInterface(ClassInterfaceType.None), ProgId("ZALDALIN.WORKFLOW")> _
Public Class WORKFLOW
Inherits ImplWORKFLOW
Implements ZALDALIN._WORKFLOW

  Public Function CountInactive() As Integer Implements _WORKFLOW.CountInactive
    CountInactive = ImplCountInactive()
  End Function

  Public WriteOnly Property DsnFi As String Implements _WORKFLOW.DsnFi
    Set(value As String)
      Dsn_Fi = value
    End Set
  End Property

  Public WriteOnly Property DsnFiType As Short Implements _WORKFLOW.DsnFiType
    Set(value As Short)
      Dsn_FiType = value
    End Set
  End Property
End Class
