''' <summary>
''' Holds five strings for a test, its main test, BmcSlno, BmcCnt and an interpretation status; the
''' constructor copies each argument into its matching field.
''' </summary>
Structure InterpretationList
    Public TestName As String
    Public MainTestName As String
    Public BmcSlno As String
    Public BmcCnt As String
    Public IntrPrtnStatus As String

    Public Sub New(ByVal _TestName As String, _MainTestName As String, ByVal _BmcSlno As String, ByVal _BmcCnt As String, _IntrPrtnStatus As String)
        TestName = _TestName
        MainTestName = _MainTestName
        BmcSlno = _BmcSlno
        BmcCnt = _BmcCnt
        IntrPrtnStatus = _IntrPrtnStatus


    End Sub
End Structure
