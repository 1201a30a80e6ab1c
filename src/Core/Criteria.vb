Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' Conditions for a RetrieveAsDt call, e.g. Add("MH_Code", "=", hoCode, " "). The field name is matched
    ''' case-insensitively against the columns of the BLL's query and always quoted; the value is passed as a parameter.
    ''' The joiner links a condition to the next one: "OR", or AND for anything else (" ").
    ''' </summary>
    Public Class Criteria
        Private ReadOnly _fields As New List(Of String)
        Private ReadOnly _operators As New List(Of String)
        Private ReadOnly _values As New List(Of Object)
        Private ReadOnly _joiners As New List(Of String)
        Private Shared ReadOnly AllowedOperators() As String = {"=", "<>", "<", ">", "<=", ">=", "LIKE"}

        Public Sub Add(ByVal field As String, ByVal op As String, ByVal value As Object, ByVal joiner As String)
            If Not AllowedOperators.Contains(op.Trim.ToUpper) Then Throw New ArgumentException("Operator not allowed: " & op)
            _fields.Add(field)
            _operators.Add(op.Trim.ToUpper)
            _values.Add(value)
            _joiners.Add(If(joiner, "").Trim.ToUpper)
        End Sub

        ''' <summary>
        ''' Returns " WHERE ..." ("" without conditions). The values are appended to values and named @pN by
        ''' their position there, so values already in the list keep their names.
        ''' </summary>
        Public Function ToWhereClause(ByVal values As List(Of Object)) As String
            Dim sql As New StringBuilder
            For i As Integer = 0 To _fields.Count - 1
                If i > 0 Then sql.Append(If(_joiners(i - 1) = "OR", " OR ", " AND "))
                sql.Append("""" & _fields(i).ToLower.Replace("""", """""") & """ " & _operators(i) & " @p" & values.Count)
                values.Add(_values(i))
            Next
            If sql.Length = 0 Then Return ""
            Return " WHERE " & sql.ToString
        End Function
    End Class

End Namespace
