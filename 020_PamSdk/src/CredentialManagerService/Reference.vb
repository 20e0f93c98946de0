' Defines the XML-serializable data types exchanged with the credential manager service:
' configuration entries, a date wrapper, an identifier subtype, sort orders and a tree of query
' criteria. XmlSerializer maps each public property to an element or attribute using the
' namespace, Order and attribute placement declared on it, so renaming, reordering or moving
' members changes the wire format. Abstract bases register their subtypes through XmlInclude,
' which lets a field typed as a base hold a listed subclass and round-trip as that subclass.
' Queries nest: logical nodes hold two child criteria, while leaf nodes compare a property with
' another property, test it against a string value, or test it alone.
Namespace CredentialManagerService
    
    ''' <summary>
    ''' Holds one keyed configuration entry: key, label, sensitive and dynamic serialize as
    ''' attributes of the element, while value is its only child element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://configuration.iasp.service.actividentity.com/")>  _
    Public Class Entry
        
        ''' <summary>
        ''' Backing field for the value child element; when it is Nothing the element is left out of
        ''' the XML.
        ''' </summary>
        Private valueField As String
        
        Private labelField As String
        
        Private sensitiveField As Boolean
        
        Private dynamicField As Boolean
        
        Private keyField As String
        
        ''' <summary>
        ''' Order:=0 pins value as the first child element; once any element member of a type uses
        ''' Order, XmlSerializer requires it on all of them, so a new element member here needs an
        ''' Order too.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property value() As String
            Get
                Return Me.valueField
            End Get
            Set
                ' Inside the setter, value names the implicit setter parameter rather than this
                ' property, so the line stores the incoming string instead of calling the property
                ' again.
                Me.valueField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property label() As String
            Get
                Return Me.labelField
            End Get
            Set
                Me.labelField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Boolean attributes have no Specified companion, so sensitive and dynamic are written on
        ''' every serialization, false included, and read back as False when the attribute is
        ''' absent.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property sensitive() As Boolean
            Get
                Return Me.sensitiveField
            End Get
            Set
                Me.sensitiveField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property dynamic() As Boolean
            Get
                Return Me.dynamicField
            End Get
            Set
                Me.dynamicField = value
            End Set
        End Property
        
        ''' <summary>
        ''' key is a string attribute; when it is Nothing the attribute is omitted rather than
        ''' written empty.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property key() As String
            Get
                Return Me.keyField
            End Get
            Set
                Me.keyField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Wraps a single DateTime as a date child element; the brackets let the VB keyword Date serve
    ''' as both class and property name, while the XML uses the plain name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://bean.util.iasp.service.actividentity.com/")>  _
    Public Class [Date]
        
        Private dateField As System.DateTime
        
        ''' <summary>
        ''' DateTime is a value type and cannot be Nothing, so this flag is the only way to express
        ''' an absent date.
        ''' </summary>
        Private dateFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property [date]() As System.DateTime
            Get
                Return Me.dateField
            End Get
            Set
                Me.dateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlSerializer pairs this ignored property with date by its Specified suffix: assigning
        ''' date alone does not emit it, callers must also set dateSpecified to True, and on reading
        ''' it becomes True only when the element was present; with dateSpecified False the wrapper
        ''' serializes empty whatever date holds.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property dateSpecified() As Boolean
            Get
                Return Me.dateFieldSpecified
            End Get
            Set
                Me.dateFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Adds no members, so it serializes exactly like Identifier but under its own XML type name
    ''' and namespace; the XmlInclude of ProfileId lets a field declared as ConfigurationId carry a
    ''' ProfileId instance.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://configuration.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ProfileId))>  _
    Public Class ConfigurationId
        Inherits Identifier
    End Class
    
    ''' <summary>
    ''' Abstract sort instruction that cannot be instantiated; AscendingOrder or DescendingOrder,
    ''' registered by XmlInclude, stand in its place, written with an xsi:type naming the concrete
    ''' class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AscendingOrder)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DescendingOrder))>  _
    Public MustInherit Class Order
        
        ''' <summary>
        ''' Serialized first because of Order:=0, ahead of the property being sorted on.
        ''' </summary>
        Private orderDirectionField As OrderDirection
        
        Private propertyField As CriterionProperty
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property orderDirection() As OrderDirection
            Get
                Return Me.orderDirectionField
            End Get
            Set
                Me.orderDirectionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Typed as the abstract CriterionProperty, so the assigned object must be a concrete
        ''' registered subclass such as CredentialProperty; Nothing omits the element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property [property]() As CriterionProperty
            Get
                Return Me.propertyField
            End Get
            Set
                Me.propertyField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Abstract handle for a property used in sorting or filtering; CredentialProperty is the
    ''' subtype registered here through XmlInclude, and other subclasses need registering before the
    ''' serializer accepts them where this base is the declared type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(CredentialProperty))>  _
    Public MustInherit Class CriterionProperty
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://credential.iasp.service.actividentity.com/")>  _
    Public Class CredentialProperty
        Inherits CriterionProperty
        
        ''' <summary>
        ''' Holds a CredentialEnum member naming the credential field meant; an enum always has some
        ''' value even when never assigned, which is why the Specified flag below decides whether it
        ''' is emitted.
        ''' </summary>
        Private propertyField As CredentialEnum
        
        Private propertyFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property [property]() As CredentialEnum
            Get
                Return Me.propertyField
            End Get
            Set
                Me.propertyField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be set to True after assigning property, or the property element is omitted and an
        ''' empty CredentialProperty is sent; deserialization sets it True only when the element was
        ''' present.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property propertySpecified() As Boolean
            Get
                Return Me.propertyFieldSpecified
            End Get
            Set
                Me.propertyFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Root of the query criteria tree, with no members of its own; its XmlInclude list registers
    ''' the whole criterion family, so a field typed Criterion, such as the children of
    ''' LogicalCriterion, can deserialize into any listed node.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RestrictionCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ComparisonCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserEqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NotEqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterEqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LogicalCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AndCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(OrCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LogicEvaluationCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsNotNullCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsNullCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(MappedCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EvaluationCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(StartsWithCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserEqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterEqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EndsWithCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ContainsCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NotEqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AnyCriterion))>  _
    Public MustInherit Class Criterion
    End Class
    
    ''' <summary>
    ''' Abstract base for the restricting criteria; its XmlInclude list is Criterion's list without
    ''' itself and without AnyCriterion, so members declared as RestrictionCriterion accept these
    ''' subtypes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ComparisonCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserEqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NotEqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterEqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LogicalCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AndCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(OrCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LogicEvaluationCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsNotNullCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsNullCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(MappedCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EvaluationCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(StartsWithCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserEqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterEqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EndsWithCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ContainsCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NotEqualCriterion))>  _
    Public MustInherit Class RestrictionCriterion
        Inherits Criterion
    End Class
    
    ''' <summary>
    ''' Compares two properties against each other rather than a property against a literal; this
    ''' class holds no operator field, so the comparison kind is conveyed only by which registered
    ''' subclass is instantiated.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserEqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NotEqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterEqualPropertyCriterion))>  _
    Public MustInherit Class ComparisonCriterion
        Inherits RestrictionCriterion
        
        ''' <summary>
        ''' Both sides are CriterionProperty, so each must be a concrete registered subtype such as
        ''' CredentialProperty; leftProperty is written first, then rightProperty, per their Order
        ''' values.
        ''' </summary>
        Private leftPropertyField As CriterionProperty
        
        Private rightPropertyField As CriterionProperty
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property leftProperty() As CriterionProperty
            Get
                Return Me.leftPropertyField
            End Get
            Set
                Me.leftPropertyField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property rightProperty() As CriterionProperty
            Get
                Return Me.rightPropertyField
            End Get
            Set
                Me.rightPropertyField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Binary node whose children are themselves Criterion, so conditions nest to any depth: three
    ''' conditions a, b and c combine as one LogicalCriterion whose leftCriterion is another
    ''' LogicalCriterion holding a and b and whose rightCriterion is c. AndCriterion and OrCriterion
    ''' are its registered concrete forms.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AndCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(OrCriterion))>  _
    Public MustInherit Class LogicalCriterion
        Inherits RestrictionCriterion
        
        ''' <summary>
        ''' Typed Criterion rather than RestrictionCriterion, so a child may be any registered
        ''' criterion, AnyCriterion included; a Nothing child is left out of the XML.
        ''' </summary>
        Private leftCriterionField As Criterion
        
        Private rightCriterionField As Criterion
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property leftCriterion() As Criterion
            Get
                Return Me.leftCriterionField
            End Get
            Set
                Me.leftCriterionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property rightCriterion() As Criterion
            Get
                Return Me.rightCriterionField
            End Get
            Set
                Me.rightCriterionField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Tests a single property with no comparison value; IsNullCriterion and IsNotNullCriterion are
    ''' its registered concrete forms.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsNotNullCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsNullCriterion))>  _
    Public MustInherit Class LogicEvaluationCriterion
        Inherits RestrictionCriterion
        
        ''' <summary>
        ''' The only element of this node; unlike EvaluationCriterion there is no value element to
        ''' fill.
        ''' </summary>
        Private propertyField As CriterionProperty
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property [property]() As CriterionProperty
            Get
                Return Me.propertyField
            End Get
            Set
                Me.propertyField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Tests one property against a literal string value; this class holds no operator, so the kind
    ''' of test comes from which registered subclass, such as EqualCriterion or StartsWithCriterion,
    ''' is instantiated.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(StartsWithCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserEqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterEqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EndsWithCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ContainsCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NotEqualCriterion))>  _
    Public MustInherit Class EvaluationCriterion
        Inherits RestrictionCriterion
        
        Private propertyField As CriterionProperty
        
        ''' <summary>
        ''' The comparison value is held as a string whatever the property's type, so non-text
        ''' values have to be turned into text before assigning; Nothing omits the element.
        ''' </summary>
        Private valueField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property [property]() As CriterionProperty
            Get
                Return Me.propertyField
            End Get
            Set
                Me.propertyField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written after property because of Order:=1.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property value() As String
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
    End Class
    
End Namespace
