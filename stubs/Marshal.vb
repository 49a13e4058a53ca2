' Stand-in : sans COM, il n'y a rien à libérer ; compilé dans le module (src/prjImpressionAnalyses.vbproj).
Namespace Global.System.Runtime.InteropServices
    Friend NotInheritable Class Marshal
        Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
            Return 0
        End Function
    End Class
End Namespace
