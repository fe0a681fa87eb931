' Declares the XML-serializable shape of one function definition: the root igniteFunc holds
' request settings such as endpoint, method, format, postData and two delimiters, plus arrays of
' igniteFuncInput and igniteFuncOutput and a single igniteFuncStatus. XmlSerializer creates each
' object with its parameterless constructor and then assigns just the attributes and elements
' found in the XML, so the field initializers become the defaults for anything omitted. Properties
' marked XmlAttribute map to attributes of their element, and the unmarked ones map to child
' elements named after the property. Apart from uppercasing an input's type, none of these classes
' transforms or checks the values it carries.
Imports System
Imports System.Xml.Serialization
Imports System.ComponentModel

''' <summary>
''' AnonymousType keeps the class name out of the schema type name, and DebuggerStepThrough makes
''' the debugger step over these trivial accessors.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class igniteFunc
    
    ''' <summary>
    ''' Initializing the string fields to "" means a missing attribute or element reads back as ""
    ''' rather than Nothing, so callers can compare or concatenate these values without a null
    ''' check.
    ''' </summary>
    Private descriptionField As String = ""
    
    Private documentField As String = ""
    
    Private exampleField As String = ""
    
    ''' <summary>
    ''' Unlike the strings, both arrays and the status object have no initializer, so they stay
    ''' Nothing when their element is absent from the XML.
    ''' </summary>
    Private inputsField() As igniteFuncInput
    
    Private outputsField() As igniteFuncOutput
    
    Private statusField As igniteFuncStatus
    
    Private nameField As String = ""
    
    Private endpointField As String = ""
    
    Private methodField As String = ""
    
    Private formatField As String = ""
    
    Private postDataField As String = ""
    
    Private jsonRootForXMLField As String = ""
    
    ''' <summary>
    ''' With the defaults ";" and "=", a definition that omits both attributes expects field and
    ''' value separators as in "a=1;b=2", giving pairs a/1 and b/2.
    ''' </summary>
    Private fieldDelimiterField As String = ";"
    
    Private valueDelimiterField As String = "="
    
    Private windowsAuthField As String = ""
    
    ''' <summary>
    ''' With no XmlAttribute marker, document, description and example are written as child elements
    ''' holding text rather than as attributes.
    ''' </summary>
    Public Property document() As String
        Get
            Return Me.documentField
        End Get
        Set
            Me.documentField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property windowsAuth() As String
        Get
            Return Me.windowsAuthField
        End Get
        Set
            Me.windowsAuthField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property valueDelimiter() As String
        Get
            Return Me.valueDelimiterField
        End Get
        Set
            Me.valueDelimiterField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property fieldDelimiter() As String
        Get
            Return Me.fieldDelimiterField
        End Get
        Set
            Me.fieldDelimiterField = value
        End Set
    End Property
    
    Public Property description() As String
        Get
            Return Me.descriptionField
        End Get
        Set
            Me.descriptionField = value
        End Set
    End Property
    
    Public Property example() As String
        Get
            Return Me.exampleField
        End Get
        Set
            Me.exampleField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Inputs serialize as an &lt;inputs&gt; wrapper element holding one &lt;input&gt; child per
    ''' item; IsNullable false means a Nothing entry is left out instead of being written with
    ''' xsi:nil.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("input", IsNullable:=false)> _
    Public Property inputs() As igniteFuncInput()
        Get
            Return Me.inputsField
        End Get
        Set
            Me.inputsField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlArrayItemAttribute("output", IsNullable:=false)> _
    Public Property outputs() As igniteFuncOutput()
        Get
            Return Me.outputsField
        End Get
        Set
            Me.outputsField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Status is a single nested element whose ERROR_path and OK_path are attributes.
    ''' </summary>
    Public Property status() As igniteFuncStatus
        Get
            Return Me.statusField
        End Get
        Set
            Me.statusField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property jsonRootForXML() As String
        Get
            Return Me.jsonRootForXMLField
        End Get
        Set
            Me.jsonRootForXMLField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property format() As String
        Get
            Return Me.formatField
        End Get
        Set
            Me.formatField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property endpoint() As String
        Get
            Return Me.endpointField
        End Get
        Set
            Me.endpointField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property method() As String
        Get
            Return Me.methodField
        End Get
        Set
            Me.methodField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property postData() As String
        Get
            Return Me.postDataField
        End Get
        Set
            Me.postDataField = value
        End Set
    End Property
    
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class igniteFuncInput
    
    Private valueField As String = ""
    
    Private nameField As String = ""
    
    Private typeField As String = ""
    
    ''' <summary>
    ''' An input that omits method reads back as "GET", and one that omits process reads back as
    ''' "append", not as "".
    ''' </summary>
    Private methodField As String = "GET"
    
    Private processField As String = "append"
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property value() As String
        Get
            Return Me.valueField
        End Get
        Set
            Me.valueField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property process() As String
        Get
            Return Me.processField
        End Get
        Set
            Me.processField = value
        End Set
    End Property
    
    ''' <summary>
    ''' The brackets escape the Visual Basic keyword Type; the XML attribute is still named type.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property [type]() As String
        Get
            Return Me.typeField
        End Get
        Set
            ' The setter stores value.ToUpper, so "string" from the XML is held as "STRING" and
            ' any test against this property must use the uppercase form; ToUpper follows the
            ' current culture, and a Nothing value raises NullReferenceException here.
            Me.typeField = value.ToUpper
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property method() As String
        Get
            Return Me.methodField
        End Get
        Set
            Me.methodField = value
        End Set
    End Property
    
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class igniteFuncStatus
    
    ''' <summary>
    ''' Field names keep the case produced from the attribute names, so the public properties
    ''' ERROR_path and OK_path are the names that appear in the XML.
    ''' </summary>
    Private eRROR_pathField As String = ""
    
    Private oK_pathField As String = ""
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property ERROR_path() As String
        Get
            Return Me.eRROR_pathField
        End Get
        Set
            Me.eRROR_pathField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property OK_path() As String
        Get
            Return Me.oK_pathField
        End Get
        Set
            Me.oK_pathField = value
        End Set
    End Property
    
End Class
''' <summary>
''' One output of a function: its name, and the path to the value in the reply. Both are "" when
''' omitted.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class igniteFuncOutput
    
    Private nameField As String = ""
    
    Private pathField As String = ""
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property path() As String
        Get
            Return Me.pathField
        End Get
        Set
            Me.pathField = value
        End Set
    End Property
    
End Class
