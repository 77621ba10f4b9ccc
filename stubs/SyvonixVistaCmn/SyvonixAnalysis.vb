' Stand-in for the SyvonixAnalysis part of SyvonixVistaCmn.dll: the kinds of sub-population.
Namespace SyvonixAnalysis

    Public Enum ePopulationType
        UserSubpopulation = 1
    End Enum

End Namespace
