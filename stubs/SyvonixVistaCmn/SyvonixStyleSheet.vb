' Stand-in for the SyvonixStyleSheet part of SyvonixVistaCmn.dll: table styles.
Namespace SyvonixStyleSheet

    Public Interface ITabStyle
        ReadOnly Property Id() As Integer
    End Interface

    Public NotInheritable Class TabStyleFactory
        Private Sub New()
        End Sub

        ''' <summary>The AV_TabStyles row of the default database.</summary>
        Public Shared Function GetTabStyle(ByVal TabStyleId As Integer) As ITabStyle
            Return SyvonixDAL.TableRow.Read("AV_TabStyles", "TabStyleId", "TabStyleId", TabStyleId)
        End Function
    End Class

End Namespace
