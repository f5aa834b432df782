Imports System.Web.Optimization

Public Module BundleConfig
    ' The API ships no scripts or styles, so there is nothing to bundle.
    Public Sub RegisterBundles(ByVal bundles As BundleCollection)
    End Sub
End Module
