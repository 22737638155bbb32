Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Global.Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        ''' <summary>
        ''' Reads or writes one named value of a params object. A third argument of "1" asks that a
        ''' missing name be added; writing through Item always adds it, so it needs nothing more.
        ''' </summary>
        Public Property ParamsValue(pParams As ISAFParams, pName As String, Optional pAdd As String = "") As Object
            Get
                Return pParams(pName)
            End Get
            Set(pValue As Object)
                pParams(pName) = pValue
            End Set
        End Property

    End Module

End Namespace
