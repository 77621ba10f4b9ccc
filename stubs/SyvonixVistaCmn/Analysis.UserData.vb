' Stand-in for the Analysis.UserData part of SyvonixVistaCmn.dll: portfolio settings and items.
Namespace Analysis.UserData

    Public Interface IPortfolioSettings
        Property ExportOptions As XTab.IMergeOptionsExport
        Function ToXml() As String
    End Interface

    Public Interface IPortfolioItem
        Function ToXml() As String
        ReadOnly Property LastException As Exception
    End Interface

    Public NotInheritable Class PortfolioFactory
        Private Sub New()
        End Sub

        Public Shared Function GetPortfolioSettings() As IPortfolioSettings
            Return New PortfolioSettings()
        End Function

        Public Shared Function GetPortfolioItem(ByVal Id As Integer, ByVal Title As String, ByVal Definition As XTab.IXTabDefinition) As IPortfolioItem
            Throw New NotImplementedException("Issue 6: survey conversions")
        End Function

        Public Shared Function GetPortfolioItem(ByVal Composite As SyvonixDAL.DbObjectComposite) As IPortfolioItem
            Throw New NotImplementedException("Issue 6: survey conversions")
        End Function

        ''' <summary>Written as &lt;PortfolioSettings&gt;&lt;ExportOptions ... /&gt;&lt;/PortfolioSettings&gt;.</summary>
        Private Class PortfolioSettings
            Implements IPortfolioSettings
            Public Property ExportOptions As XTab.IMergeOptionsExport = XTab.MergeOptionsFactory.GetExportOptions() Implements IPortfolioSettings.ExportOptions

            Public Function ToXml() As String Implements IPortfolioSettings.ToXml
                Return XTab.OptionsXml.ToXml("PortfolioSettings", Me)
            End Function
        End Class
    End Class

End Namespace
