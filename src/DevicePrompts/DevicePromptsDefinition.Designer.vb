Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace SIM.DevicePrompts
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/DevicePromptsDefinition.xsd", IsNullable:=false)>  _
    Partial Public Class promptsDefinition
        
        Private cashierInitField() As payment
        
        Private customerInitField() As payment
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Property cashierInit() As payment()
            Get
                Return Me.cashierInitField
            End Get
            Set
                Me.cashierInitField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Property customerInit() As payment()
            Get
                Return Me.customerInitField
            End Get
            Set
                Me.customerInitField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/DevicePromptsDefinition.xsd")>  _
    Partial Public Class payment
        
        Private promptField() As prompt
        
        Private approveField() As prompt
        
        Private declineField() As prompt
        
        Private typeField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("prompt")>  _
        Public Property prompt() As prompt()
            Get
                Return Me.promptField
            End Get
            Set
                Me.promptField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property approve() As prompt()
            Get
                Return Me.approveField
            End Get
            Set
                Me.approveField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property decline() As prompt()
            Get
                Return Me.declineField
            End Get
            Set
                Me.declineField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/DevicePromptsDefinition.xsd")>  _
    Partial Public Class prompt
        
        Private textField As String
        
        Private destinationField As String
        
        Private altTextField As String
        
        Private sizeField As size
        
        Private typeField As String
        
        '''<remarks/>
        Public Property text() As String
            Get
                Return Me.textField
            End Get
            Set
                Me.textField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property destination() As String
            Get
                Return Me.destinationField
            End Get
            Set
                Me.destinationField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property altText() As String
            Get
                Return Me.altTextField
            End Get
            Set
                Me.altTextField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property size() As size
            Get
                Return Me.sizeField
            End Get
            Set
                Me.sizeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
    End Class
    
End Namespace
