''' <summary>
''' Holds one payroll company and its employees as a serializable SageDataObject, and gives the rest
''' of the assembly all of their records as one flat list of object sequences. The constructor
''' starts both properties at Nothing. Callers must assign company and employees before reading
''' allObjects, because that getter dereferences both. getRecordNumber and toCode override base
''' members with fixed results.
''' </summary>
<Serializable(), Reflection.Obfuscation(ApplyToMembers:=True, Feature:="renaming", Exclude:=True, StripAfterObfuscation:=False)> _
Public Class SagePayrollData
    Inherits SageDataObject

    Private _company As PayrollCompany

    Private _employees As List(Of Employee)

#Region " Constructors "

    Public Sub New()
        ' These are assigned through the properties, and allObjects cannot be built until both
        ' hold values again.
        company = Nothing
        employees = Nothing
    End Sub

#End Region

#Region " Properties "
    Public Property company As PayrollCompany
        Get
            Return _company
        End Get
        Set(value As PayrollCompany)
            _company = value
        End Set
    End Property

    Public Property employees As List(Of Employee)
        Get
            Return _employees
        End Get
        Set(value As List(Of Employee))
            _employees = value
        End Set
    End Property

#End Region

#Region " Functions "
    ''' <summary>
    ''' Always returns 1, whatever company or employees contain.
    ''' </summary>
    Friend Overrides Function getRecordNumber() As Integer
        Return 1
    End Function
#End Region

#Region " Read Only Properties "
    Friend ReadOnly Property allObjects() As List(Of IEnumerable(Of Object))
        Get
            ' Builds eighteen sequences in a fixed order: the company wrapped in a one-item list,
            ' its four collections, the employees, each employee child collection flattened across
            ' all employees, then the hours, rates and totals under every employee deduction and
            ' payment. employeeYTDs uses Select, so each employee adds exactly one item rather
            ' than its contents. The Select and SelectMany sequences are lazy and read the
            ' employees only when enumerated. The inner ToList calls copy the flattened deductions
            ' and payments as soon as the getter runs.
            Dim lstTemp = New List(Of IEnumerable(Of Object)) From {New List(Of PayrollCompany) From {company},
                                                                    company.costCentres,
                                                                    company.deductions,
                                                                    company.departments,
                                                                    company.payments,
                                                                    employees,
                                                                    employees.SelectMany(Function(c) c.employeeAbsences),
                                                                    employees.SelectMany(Function(c) c.employeeDeductions),
                                                                    employees.SelectMany(Function(c) c.employeePatterns),
                                                                    employees.SelectMany(Function(c) c.employeePayments),
                                                                    employees.SelectMany(Function(c) c.employeePensions),
                                                                    employees.Select(Function(c) c.employeeYTDs),
                                                                    employees.SelectMany(Function(c) c.employeeDeductions).ToList().SelectMany(Function(c) c.deductionHours),
                                                                    employees.SelectMany(Function(c) c.employeeDeductions).ToList().SelectMany(Function(c) c.deductionRates),
                                                                    employees.SelectMany(Function(c) c.employeeDeductions).ToList().SelectMany(Function(c) c.deductionTotalsToDeduct),
                                                                    employees.SelectMany(Function(c) c.employeePayments).ToList().SelectMany(Function(c) c.paymentHours),
                                                                    employees.SelectMany(Function(c) c.employeePayments).ToList().SelectMany(Function(c) c.paymentRates),
                                                                    employees.SelectMany(Function(c) c.employeePayments).ToList().SelectMany(Function(c) c.paymentTotalsToDeduct)}
            Return lstTemp
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Produces no code text for this type; the result is always an empty string.
    ''' </summary>
    Public Overrides Function toCode() As String
        Return String.Empty
    End Function

End Class
