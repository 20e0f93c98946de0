' Declares data classes whose public properties XmlSerializer maps to and from XML, with each
' class's XML type placed in a fixed namespace and its child elements written in the sequence set
' by Order. The abstract Managed and ContentManaged supply timestamps and state to
' SerializableSecurityModuleComponent. That component holds SerializableApplication items, which
' in turn hold credentials, key version aliases and a ProfileId from the Identifier chain. Order,
' CriterionProperty and Criterion are abstract bases whose XmlInclude lists let derived instances
' pass through base-typed members tagged with xsi:type. The classes only get and set fields, and
' optional value-type elements are written only once their Specified flag is set to True.
Imports System

Namespace SecurityModuleManagerImpl
    
    ''' <summary>
    ''' Adds a platformIds list and a component type string to the members inherited from
    ''' SecurityModuleRef, and XmlSerializer writes the inherited elements before these two.
    ''' Serializable lets runtime formatters copy the private fields. DebuggerStepThrough makes the
    ''' debugger step over the accessors, and DesignerCategory("code") opens the class as code
    ''' rather than as a designer surface; the same block heads each class below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>  _
    Public Class SecurityModuleAlias
        Inherits SecurityModuleRef
        
        ''' <summary>
        ''' Backing array for platformIds; the getter hands out this same array reference, so
        ''' changes a caller makes to its items show up in any later serialization.
        ''' </summary>
        Private platformIdsField() As Parameter
        
        Private securityModuleComponentTypeField As String
        
        ''' <summary>
        ''' Because a name is given and there is no XmlArray attribute, each Parameter is written as
        ''' its own sibling platformIds element with no wrapper. IsNullable makes a Nothing item
        ''' come out as an empty element flagged xsi:nil instead of being dropped.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("platformIds", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true, Order:=0)>  _
        Public Property platformIds() As Parameter()
            Get
                Return Me.platformIdsField
            End Get
            Set
                Me.platformIdsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Unqualified form writes the element without a namespace, so it is matched by local name
        ''' even though the class's XML type sits in its own namespace.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property securityModuleComponentType() As String
            Get
                Return Me.securityModuleComponentTypeField
            End Get
            Set
                Me.securityModuleComponentTypeField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Four optional strings written as child elements in the order encoding, id, type, value; a
    ''' property left Nothing is omitted from the output because none of them is marked nullable.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://bean.util.iasp.service.actividentity.com/")>  _
    Public Class Parameter
        
        Private encodingField As String
        
        Private idField As String
        
        Private typeField As String
        
        Private valueField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property encoding() As String
            Get
                Return Me.encodingField
            End Get
            Set
                Me.encodingField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property value() As String
            Get
                Return Me.valueField
            End Get
            Set
                ' Inside this setter the bare name value is the implicit setter argument, which
                ' shadows the property of the same name, so this line stores the incoming string
                ' rather than reading the property back.
                Me.valueField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Adds no members; id and type come from Identifier. It differs from ConfigurationId only by
    ''' its XML type name, which XmlSerializer writes as xsi:type when an instance sits in a member
    ''' declared as a base type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://profile.iasp.service.actividentity.com/")>  _
    Public Class ProfileId
        Inherits ConfigurationId
        
    End Class
    
    ''' <summary>
    ''' The XmlInclude of ProfileId lets a serializer that sees ConfigurationId also read and write
    ''' ProfileId instances; without it, writing a ProfileId through a ConfigurationId-typed member
    ''' throws InvalidOperationException.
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
    ''' Being MustInherit, it can only be read through an xsi:type that names one of the three
    ''' included derived types; an element with no xsi:type, or an unknown one, cannot be read into
    ''' an Identifier-typed member.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://bean.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ConfigurationId)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ProfileId)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(CredentialId))>  _
    Public MustInherit Class Identifier
        
        Private idField As String
        
        Private typeField As String
        
        ''' <summary>
        ''' Base members are written before any element a derived class adds, because XmlSerializer
        ''' emits inherited members first, so every identifier starts with id and then type.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Sits under ContentManaged, so its XML starts with the five lifecycle elements from Managed,
    ''' followed by the repeated applications elements and then type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>  _
    Public Class SerializableSecurityModuleComponent
        Inherits ContentManaged
        
        Private applicationsField() As SerializableApplication
        
        Private typeField As String
        
        ''' <summary>
        ''' Each application is a flattened applications element; since SerializableApplication also
        ''' derives from ContentManaged, every item carries its own created, modified, state and
        ''' validity elements ahead of its content.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("applications", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true, Order:=0)>  _
        Public Property applications() As SerializableApplication()
            Get
                Return Me.applicationsField
            End Get
            Set
                Me.applicationsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds per-application content: credentials and key version aliases as flattened repeated
    ''' elements, plus description, label, a manageable flag and a ProfileId, all after the
    ''' inherited Managed elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>  _
    Public Class SerializableApplication
        Inherits ContentManaged
        
        Private credentialsField() As Credential
        
        Private descriptionField As String
        
        Private keyVersionAliasesField() As KeyVersionAlias
        
        Private labelField As String
        
        ''' <summary>
        ''' Boolean with no manageableSpecified companion, so manageable is always written, as false
        ''' when never set, and a missing element on read leaves it False.
        ''' </summary>
        Private manageableField As Boolean
        
        Private profileIdField As ProfileId
        
        ''' <summary>
        ''' Orders 0 to 5 fix the element sequence of this class. Changing one number changes what
        ''' is written, and XmlSerializer rejects the class if any element member lacks an Order
        ''' once another member has one.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("credentials", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true, Order:=0)>  _
        Public Property credentials() As Credential()
            Get
                Return Me.credentialsField
            End Get
            Set
                Me.credentialsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute("keyVersionAliases", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true, Order:=2)>  _
        Public Property keyVersionAliases() As KeyVersionAlias()
            Get
                Return Me.keyVersionAliasesField
            End Get
            Set
                Me.keyVersionAliasesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property label() As String
            Get
                Return Me.labelField
            End Get
            Set
                Me.labelField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property manageable() As Boolean
            Get
                Return Me.manageableField
            End Get
            Set
                Me.manageableField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Declared as ProfileId, so a value is written as a profileId element with id and type
        ''' children; a Nothing value is left out because IsNullable is not set.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property profileId() As ProfileId
            Get
                Return Me.profileIdField
            End Get
            Set
                Me.profileIdField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Mixes forms: value is a child element, while label, sensitive, dynamic and key are
    ''' attributes on the entry's own element. For example, key "k", value "v", sensitive True and
    ''' label Nothing give sensitive="true" dynamic="false" key="k" on the element, with a value
    ''' child holding v.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://configuration.iasp.service.actividentity.com/")>  _
    Public Class Entry
        
        Private valueField As String
        
        Private labelField As String
        
        ''' <summary>
        ''' Boolean attributes have no Specified companion, so sensitive and dynamic are always
        ''' emitted as true or false, while string attributes left Nothing are omitted.
        ''' </summary>
        Private sensitiveField As Boolean
        
        Private dynamicField As Boolean
        
        Private keyField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property value() As String
            Get
                Return Me.valueField
            End Get
            Set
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
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property sensitive() As Boolean
            Get
                Return Me.sensitiveField
            End Get
            Set
                Me.sensitiveField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The brackets only escape the identifier; the XML attribute name stays dynamic.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property [dynamic]() As Boolean
            Get
                Return Me.dynamicField
            End Get
            Set
                Me.dynamicField = value
            End Set
        End Property
        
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
    ''' Root of the lifecycle hierarchy: every derived type's XML opens with created, modified,
    ''' state, validityEnd and validityStart in that order. Its XmlInclude list must name each
    ''' concrete type that may be written through a Managed-typed member; a subclass missing from it
    ''' fails with InvalidOperationException when written that way.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://lifecycle.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(Credential)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ContentManaged)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SerializableSecurityModuleComponent)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SerializableApplication)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SecurityModuleWorkflow)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SecurityModule))>  _
    Public MustInherit Class Managed
        
        ''' <summary>
        ''' Bracketed [Date] resolves to the wrapper class declared below, not to the Date keyword
        ''' for System.DateTime. Each timestamp is therefore a nested element with its own date
        ''' child, and a Nothing value omits the timestamp entirely.
        ''' </summary>
        Private createdField As [Date]
        
        Private modifiedField As [Date]
        
        ''' <summary>
        ''' No check is made on the text: any string is accepted, and Nothing drops the state
        ''' element.
        ''' </summary>
        Private stateField As String
        
        Private validityEndField As [Date]
        
        Private validityStartField As [Date]
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property created() As [Date]
            Get
                Return Me.createdField
            End Get
            Set
                Me.createdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property modified() As [Date]
            Get
                Return Me.modifiedField
            End Get
            Set
                Me.modifiedField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property state() As String
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property validityEnd() As [Date]
            Get
                Return Me.validityEndField
            End Get
            Set
                Me.validityEndField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property validityStart() As [Date]
            Get
                Return Me.validityStartField
            End Get
            Set
                Me.validityStartField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Wraps a System.DateTime so that a timestamp can be absent at two levels: the whole wrapper
    ''' can be Nothing, or it can be present with dateSpecified False, in which case it is written
    ''' as an empty element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://bean.util.iasp.service.actividentity.com/")>  _
    Public Class [Date]
        
        ''' <summary>
        ''' Unbracketed Date here is the VB keyword for System.DateTime, whose default is
        ''' DateTime.MinValue when nothing has been assigned or read.
        ''' </summary>
        Private dateField As Date
        
        Private dateFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property [date]() As Date
            Get
                Return Me.dateField
            End Get
            Set
                Me.dateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlSerializer pairs a member named dateSpecified with date: date is written only while
        ''' this is True, and reading sets it True when a date element appears. Setting date alone
        ''' therefore serializes nothing; callers must also set dateSpecified to True before
        ''' serializing.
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
    ''' Adds no members; it is a second abstract layer whose XmlInclude list names the three
    ''' concrete content types, so members typed as ContentManaged can carry any of them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SerializableSecurityModuleComponent)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SerializableApplication)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SecurityModuleWorkflow))>  _
    Public MustInherit Class ContentManaged
        Inherits Managed
        
    End Class
    
    ''' <summary>
    ''' Its only own member is id, written after the five inherited Managed elements; a Nothing id
    ''' is omitted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>  _
    Public Class SecurityModuleWorkflow
        Inherits ContentManaged
        
        Private idField As SecurityModuleWorkflowId
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property id() As SecurityModuleWorkflowId
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Empty abstract base: an instance can only be read or written as the included
    ''' SecurityModuleComponentId type, identified by xsi:type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SecurityModuleComponentId))>  _
    Public MustInherit Class SecurityModuleComponentRef
        
    End Class
    
    ''' <summary>
    ''' Abstract sort specification holding a direction and the property to sort on; concrete values
    ''' are DescendingOrder or AscendingOrder, which the include list lets XmlSerializer recognise.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DescendingOrder)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AscendingOrder))>  _
    Public MustInherit Class Order
        
        Private orderDirectionField As OrderDirection
        
        ''' <summary>
        ''' Declared as the abstract CriterionProperty, so the value must be one of its four
        ''' included subclasses. It is written with an xsi:type naming that subclass; for example,
        ''' an ApplicationProperty appears as a property element whose xsi:type is
        ''' ApplicationProperty in that class's namespace.
        ''' </summary>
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
        ''' Property is a VB keyword, so the name needs brackets; the XML element is still named
        ''' property.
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
    ''' Empty abstract base shared by the four enum-holding property classes below, letting Order
    ''' refer to a property of any of those kinds through one type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(CredentialProperty)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ApplicationProperty)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SecurityModuleProperty)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SecurityModuleComponentProperty))>  _
    Public MustInherit Class CriterionProperty
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://credential.iasp.service.actividentity.com/")>  _
    Public Class CredentialProperty
        Inherits CriterionProperty
        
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
        ''' Same Specified pattern as in [Date]: the property element is written only when
        ''' propertySpecified is True, so a value set without raising the flag is dropped. After
        ''' reading, a False flag means the element was absent rather than holding the enum's
        ''' default.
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
    ''' Same shape as CredentialProperty but holding an ApplicationEnum; its XML type lives in a
    ''' different namespace from CredentialProperty's, so the xsi:type written for it differs as
    ''' well.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>  _
    Public Class ApplicationProperty
        Inherits CriterionProperty
        
        Private propertyField As ApplicationEnum
        
        Private propertyFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property [property]() As ApplicationEnum
            Get
                Return Me.propertyField
            End Get
            Set
                Me.propertyField = value
            End Set
        End Property
        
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
    ''' Same shape again with SecurityModuleEnum; the value reaches the output only when
    ''' propertySpecified is True.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>  _
    Public Class SecurityModuleProperty
        Inherits CriterionProperty
        
        Private propertyField As SecurityModuleEnum
        
        Private propertyFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property [property]() As SecurityModuleEnum
            Get
                Return Me.propertyField
            End Get
            Set
                Me.propertyField = value
            End Set
        End Property
        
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
    ''' Same shape with SecurityModuleComponentEnum; leaving propertySpecified False omits the
    ''' property element even if a value was assigned.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/")>  _
    Public Class SecurityModuleComponentProperty
        Inherits CriterionProperty
        
        Private propertyField As SecurityModuleComponentEnum
        
        Private propertyFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property [property]() As SecurityModuleComponentEnum
            Get
                Return Me.propertyField
            End Get
            Set
                Me.propertyField = value
            End Set
        End Property
        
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
    ''' Empty abstract root for query criteria. Each criterion class that may be written through a
    ''' Criterion-typed member must appear in this include list: one absent from it fails at
    ''' serialization with InvalidOperationException, and on read an unlisted xsi:type cannot be
    ''' resolved.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RestrictionCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EvaluationCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EndsWithCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ContainsCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(StartsWithCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NotEqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserEqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterEqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(MappedCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LogicEvaluationCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsNullCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsNotNullCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ComparisonCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NotEqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserEqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterEqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LogicalCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AndCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(OrCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AnyCriterion))>  _
    Public MustInherit Class Criterion
        
    End Class
    
End Namespace
