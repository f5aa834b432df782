' A stand-in for System.Web.Optimization (BundleTable.Bundles), for running here; nothing is bundled.
Namespace Global.System.Web.Optimization

    Public Class BundleCollection
    End Class

    Public Class BundleTable
        Public Shared ReadOnly Property Bundles As New BundleCollection
    End Class

End Namespace
