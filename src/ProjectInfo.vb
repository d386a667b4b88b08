' Exposes reflection-based metadata about the assembly this class is compiled into: its name,
' version, code base and declared assembly attributes. Each property reads afresh on every access,
' and nothing is cached.
Imports System
Imports System.Reflection

Public Class ProjectInfo

    'Return the Assembly Name
    Public ReadOnly Property AsmName() As String
        Get
            ' GetExecutingAssembly returns the assembly that contains this class, not the assembly
            ' of whatever code calls the property.
            Return Assembly.GetExecutingAssembly().GetName().Name
        End Get
    End Property

    'Return the Assembly Fully Qualified Name
    Public ReadOnly Property AsmFQName() As String
        Get
            Return Assembly.GetExecutingAssembly().GetName().FullName
        End Get
    End Property

    'Return the Assembly Code Base
    Public ReadOnly Property CodeBase() As String
        Get
            Return Assembly.GetExecutingAssembly().CodeBase
        End Get
    End Property

    'Return the Assembly Copyright
    Public ReadOnly Property Copyright() As String
        Get
            Dim attr As Type
            Dim cpyr As AssemblyCopyrightAttribute

            attr = GetType(AssemblyCopyrightAttribute)
            ' Requires the assembly to declare the attribute, because indexing element (0) of an
            ' empty result throws. The same holds for Company, Description, Product and Title.
            cpyr = CType(Assembly.GetExecutingAssembly().GetCustomAttributes(attr, False)(0), AssemblyCopyrightAttribute)
            Return cpyr.Copyright
        End Get
    End Property

    'Return the Assembly Company
    Public ReadOnly Property Company() As String
        Get
            Dim attr As Type
            Dim cpny As AssemblyCompanyAttribute

            attr = GetType(AssemblyCompanyAttribute)
            cpny = CType(Assembly.GetExecutingAssembly().GetCustomAttributes(attr, False)(0), AssemblyCompanyAttribute)
            Return cpny.Company
        End Get
    End Property

    'Return the Assembly Description
    Public ReadOnly Property Description() As String
        Get
            Dim attr As Type
            Dim dc As AssemblyDescriptionAttribute

            attr = GetType(AssemblyDescriptionAttribute)
            dc = CType(Assembly.GetExecutingAssembly().GetCustomAttributes(attr, False)(0), AssemblyDescriptionAttribute)
            Return dc.Description
        End Get
    End Property

    'Return the Assembly Product name
    Public ReadOnly Property Product() As String
        Get
            Dim attr As Type
            Dim pdt As AssemblyProductAttribute

            attr = GetType(AssemblyProductAttribute)
            pdt = CType(Assembly.GetExecutingAssembly().GetCustomAttributes(attr, False)(0), AssemblyProductAttribute)
            Return pdt.Product
        End Get
    End Property

    'Return the Assembly Title.
    ' This is to pick up the default Title of each form.
    Public ReadOnly Property Title() As String
        Get
            Dim attr As Type
            Dim ttl As AssemblyTitleAttribute

            attr = GetType(AssemblyTitleAttribute)
            ttl = CType(Assembly.GetExecutingAssembly().GetCustomAttributes(attr, False)(0), AssemblyTitleAttribute)
            Return ttl.Title
        End Get
    End Property

    'Return the Assembly Version
    Public ReadOnly Property Version() As String
        Get
            ' Formats all four version parts, for example 1.2.3.4.
            Return Assembly.GetExecutingAssembly().GetName().Version.ToString()
        End Get
    End Property

End Class
