Namespace Global.Mellaria.SAF.SAFParamsTypeLib

    ''' <summary>A set of named values passed to Execute.</summary>
    Public Interface ISAFParams
        Default Property Item(pName As String) As Object
    End Interface

End Namespace
