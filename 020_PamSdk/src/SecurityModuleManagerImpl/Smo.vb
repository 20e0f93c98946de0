' Defines the XML-serialized data types for querying security modules: a tree of filter criteria,
' plus the request and response messages for two find operations. RestrictionCriterion sits at the
' root of the criteria and lists every subtype with XmlInclude. That lets the XmlSerializer write
' and read an xsi:type for whichever concrete criterion sits in a field typed as a base class.
' Callers build a criterion tree, wrap it in a find request together with ordering and paging
' values, and get back an array of ids or of modules. The types hold data only and do no
' validation.
Option Strict On
Option Explicit On


Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.ServiceModel
Imports System.Xml.Serialization

Namespace SecurityModuleManagerImpl

    ''' <summary>
    ''' Declares no members of its own and is MustInherit, so it exists only to group subtypes. The
    ''' XmlInclude list is what lets the serializer resolve a derived criterion placed in a field
    ''' typed Criterion or RestrictionCriterion. A new criterion subclass must be added here, and to
    ''' its direct parent's list, or serializing it will fail.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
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
     System.Xml.Serialization.XmlIncludeAttribute(GetType(OrCriterion))>  _
    Public MustInherit Class RestrictionCriterion
        Inherits Criterion

    End Class

    ''' <summary>
    ''' Base for criteria that test one property against a literal. The literal is carried as a
    ''' String whatever the property's type, so any conversion to a number happens outside these
    ''' types.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EndsWithCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ContainsCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(StartsWithCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NotEqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserEqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterEqualCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EqualCriterion))>  _
    Public MustInherit Class EvaluationCriterion
        Inherits RestrictionCriterion

        ''' <summary>
        ''' Backing field for [property]; stays Nothing until set, and the type neither requires nor
        ''' checks a value.
        ''' </summary>
        Private propertyField As CriterionProperty

        Private valueField As String

        ''' <summary>
        ''' Order 0 and Order 1 fix the element sequence as property then value. Once any member of
        ''' a type has an Order, the XmlSerializer needs an Order on every serialized member, so new
        ''' members must get one too.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property [property]() As CriterionProperty
            Get
                Return Me.propertyField
            End Get
            Set(ByVal value As CriterionProperty)
                Me.propertyField = value
            End Set
        End Property

        ''' <summary>
        ''' Unqualified form writes the child element without a namespace prefix, matching the other
        ''' criterion members.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property value() As String
            Get
                Return Me.valueField
            End Get
            Set(ByVal value As String)
                Me.valueField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Base for tests that take a property and no operand, as the null and not-null subtypes listed
    ''' here do. It therefore carries a property and no value element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsNullCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsNotNullCriterion))>  _
    Public MustInherit Class LogicEvaluationCriterion
        Inherits RestrictionCriterion

        Private propertyField As CriterionProperty

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property [property]() As CriterionProperty
            Get
                Return Me.propertyField
            End Get
            Set(ByVal value As CriterionProperty)
                Me.propertyField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Base for criteria that compare two properties of the same record with each other, rather
    ''' than one property with a literal, so both sides are CriterionProperty.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://query.util.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NotEqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LesserEqualPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterPropertyCriterion)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(GreaterEqualPropertyCriterion))>  _
    Public MustInherit Class ComparisonCriterion
        Inherits RestrictionCriterion

        Private leftPropertyField As CriterionProperty

        Private rightPropertyField As CriterionProperty

        ''' <summary>
        ''' Left operand; it is written first (Order 0), so swapping the two Order values would
        ''' reverse the sides of a non-symmetric test such as lesser or greater.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property leftProperty() As CriterionProperty
            Get
                Return Me.leftPropertyField
            End Get
            Set(ByVal value As CriterionProperty)
                Me.leftPropertyField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property rightProperty() As CriterionProperty
            Get
                Return Me.rightPropertyField
            End Get
            Set(ByVal value As CriterionProperty)
                Me.rightPropertyField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Joins two criteria with And or Or. Each operand is typed Criterion, so an operand can itself
    ''' be a LogicalCriterion, and a query of any depth forms a binary tree. For example, A and (B
    ''' or C) is an AndCriterion whose rightCriterion is an OrCriterion.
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

        Private leftCriterionField As Criterion

        Private rightCriterionField As Criterion

        ''' <summary>
        ''' Serialized before rightCriterion; the concrete operand type is emitted through the
        ''' XmlInclude lists above.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property leftCriterion() As Criterion
            Get
                Return Me.leftCriterionField
            End Get
            Set(ByVal value As Criterion)
                Me.leftCriterionField = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing here stops either operand from being Nothing, and the class does not guard
        ''' against a tree that contains itself.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property rightCriterion() As Criterion
            Get
                Return Me.rightCriterionField
            End Get
            Set(ByVal value As Criterion)
                Me.rightCriterionField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Uses a different XML namespace from the criteria. Through its XmlInclude list, either an
    ''' ApplicationAlias or an ApplicationId can appear where an ApplicationRef or a
    ''' WalletActionTarget is expected.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://smo.iasp.service.actividentity.com/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ApplicationAlias)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ApplicationId))>  _
    Public MustInherit Class ApplicationRef
        Inherits WalletActionTarget

    End Class

    ''' <summary>
    ''' IsWrapped wraps the four body members in a findSecurityModuleIds element. The wrapper and
    ''' member namespaces must match the service's schema character for character, or the message
    ''' will not bind.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=true, WrapperName:="findSecurityModuleIds", WrapperNamespace:="http://smo.iasp.service.actividentity.com")>  _
    Public Class findSecurityModuleIdsRequest

        ''' <summary>
        ''' Root of the filter tree; the body member is typed as the base Criterion, so any subtype
        ''' may be passed.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public criterion As Criterion

        ''' <summary>
        ''' IsNullable:=true makes a Nothing entry inside the array serialize as an element marked
        ''' xsi:nil, so it is not dropped. The ordering element name is repeated once per entry.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=1), System.Xml.Serialization.XmlElementAttribute("ordering", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public ordering() As Order

        ''' <summary>
        ''' Index and pageSize are Long value types, so they are always written; a request built
        ''' with the parameterless constructor sends 0 for both.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=2), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public index As Long

        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=3), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public pageSize As Long

        ''' <summary>
        ''' The parameterless constructor is what serialization uses to create the object before it
        ''' fills the public fields.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Stores the arguments as given: the ordering array is held by reference, so changes the
        ''' caller makes to it before sending appear in the message. No range check is applied to
        ''' index or pageSize.
        ''' </summary>
        Public Sub New(ByVal criterion As Criterion, ByVal ordering() As Order, ByVal index As Long, ByVal pageSize As Long)
            MyBase.New()
            Me.criterion = criterion
            Me.ordering = ordering
            Me.index = index
            Me.pageSize = pageSize
        End Sub
    End Class

    ''' <summary>
    ''' Wrapper for the ids result; its layout mirrors findSecurityModulesResponse, but each entry
    ''' is a SecurityModuleId rather than a full SecurityModule.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=true, WrapperName:="findSecurityModuleIdsResponse", WrapperNamespace:="http://smo.iasp.service.actividentity.com")>  _
    Public Class findSecurityModuleIdsResponse

        ''' <summary>
        ''' IsNullable:=true means individual entries may come back as Nothing when the service
        ''' sends xsi:nil elements, so consumers should check each entry.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0), System.Xml.Serialization.XmlElementAttribute("securityModuleIds", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public securityModuleIds() As SecurityModuleId

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Keeps the given array reference without copying it.
        ''' </summary>
        Public Sub New(ByVal securityModuleIds() As SecurityModuleId)
            MyBase.New()
            Me.securityModuleIds = securityModuleIds
        End Sub
    End Class

    ''' <summary>
    ''' Same body layout and member order as findSecurityModuleIdsRequest, including criterion,
    ''' ordering, index and pageSize, but it is wrapped as findSecurityModules. The wrapper name is
    ''' what selects the operation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=true, WrapperName:="findSecurityModules", WrapperNamespace:="http://smo.iasp.service.actividentity.com")>  _
    Public Class findSecurityModulesRequest

        ''' <summary>
        ''' The Order values 0 to 3 set the element sequence inside the wrapper; changing them
        ''' reorders the XML the service receives.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public criterion As Criterion

        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=1), System.Xml.Serialization.XmlElementAttribute("ordering", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public ordering() As Order

        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=2), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public index As Long

        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=3), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public pageSize As Long

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Assigns all four fields straight through. A Nothing criterion or ordering is stored as
        ''' Nothing, and the serializer then omits those elements or marks them nil.
        ''' </summary>
        Public Sub New(ByVal criterion As Criterion, ByVal ordering() As Order, ByVal index As Long, ByVal pageSize As Long)
            MyBase.New()
            Me.criterion = criterion
            Me.ordering = ordering
            Me.index = index
            Me.pageSize = pageSize
        End Sub
    End Class

    ''' <summary>
    ''' Carries full SecurityModule records instead of ids; the element name securityModules is
    ''' repeated once per returned module.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=true, WrapperName:="findSecurityModulesResponse", WrapperNamespace:="http://smo.iasp.service.actividentity.com")>  _
    Public Class findSecurityModulesResponse

        ''' <summary>
        ''' Entries may be Nothing, as in the ids response, because IsNullable is true.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://smo.iasp.service.actividentity.com", Order:=0), System.Xml.Serialization.XmlElementAttribute("securityModules", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public securityModules() As SecurityModule

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Keeps the caller's array reference; later changes to that array are visible through this
        ''' response object.
        ''' </summary>
        Public Sub New(ByVal securityModules() As SecurityModule)
            MyBase.New()
            Me.securityModules = securityModules
        End Sub
    End Class
End Namespace
