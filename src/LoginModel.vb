Imports System.ComponentModel.DataAnnotations

Public Class LoginModel
    Private CompanyNameValue As String

    ''' <summary>
    ''' Required makes model validation fail when CompanyName is empty or missing, and Display
    ''' supplies its form label.
    ''' </summary>
    <Required()> _
    <Display(Name:="Company Name")> _
    Public Property CompanyName() As String
        Get
            Return CompanyNameValue
        End Get
        Set(ByVal value As String)
            CompanyNameValue = value
        End Set
    End Property
End Class
