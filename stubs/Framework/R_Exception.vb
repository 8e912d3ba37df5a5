' Stand-in for the company framework's R_Common.R_Exception, which is not to be had here.
' It collects errors and throws itself once anything was collected.
Namespace R_Common

    Public Class R_Exception
        Inherits Exception

        Private ReadOnly maErrors As New List(Of Exception)

        Public Sub Add(poException As Exception)
            maErrors.Add(poException)
        End Sub

        Public Sub ThrowExceptionIfErrors()
            If maErrors.Count > 0 Then Throw Me
        End Sub

        ''' <summary>The collected messages, one a line, so that logging this shows them.</summary>
        Public Overrides ReadOnly Property Message As String
            Get
                Return String.Join(Environment.NewLine, maErrors.Select(Function(loError) loError.Message))
            End Get
        End Property

    End Class

End Namespace
