' Stand-in for the SyvonixChart part of SyvonixVistaCmn.dll: chart engines and templates.
Namespace SyvonixChart

    Public Enum eChartEngine
        ceOrina = 0
        ceTechnic = 1
    End Enum

    Public Interface IChartTemplate
        ReadOnly Property Id() As Integer
    End Interface

    Public NotInheritable Class ChartTemplateFactory
        Private Sub New()
        End Sub

        ''' <summary>The AV_ChartTemplates row of the default database.</summary>
        Public Shared Function GetChartTemplate(ByVal ChartTemplateId As Integer) As IChartTemplate
            Return SyvonixDAL.TableRow.Read("AV_ChartTemplates", "ChartTemplateId", "ChartTemplateId", ChartTemplateId)
        End Function
    End Class

End Namespace
