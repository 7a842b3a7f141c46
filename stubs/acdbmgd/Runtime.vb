' Stand-in for the CAD system's runtime (namespace Autodesk.AutoCAD.Runtime): there is no host
' program to start or stop and no module to load.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.Runtime

    Public NotInheritable Class RuntimeSystem
        Public Shared Sub Initialize(ByVal host As HostApplicationServices, ByVal lcid As Integer)
        End Sub

        Public Shared Sub Terminate()
        End Sub
    End Class

    Public NotInheritable Class SystemObjects
        Public Shared ReadOnly Property DynamicLinker As New DynamicLinker
    End Class

    Public Class DynamicLinker
        ' Object enablers extend the CAD system; the stand-in has none to load.
        Public Function LoadModule(ByVal fileName As String, ByVal printErrors As Boolean, ByVal asCommand As Boolean) As Boolean
            Return False
        End Function
    End Class

    Public Class RXClass
        Public ReadOnly Property Name As String
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

End Namespace
