Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' Parameters of a lab outlet (table lab_outlet). Every value is "Y" or "N"; a new object holds "" in each,
    ''' so no property is ever Nothing.
    ''' </summary>
    Public Class LABParameterSettingDTO
        Public Property EnableSrvceNosearch As String = ""
        Public Property PrintPageBreak As String = ""
        Public Property PanicResultAfterDRview As String = ""
        Public Property ShowInterpretation As String = ""
        Public Property CheckedUserForMacineResultPrint As String = ""
        Public Property ReceiveddateInsteadofEntryDate As String = ""
    End Class

End Namespace
