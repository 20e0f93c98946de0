' Defines eight credential attributes with the fixed values 0 through 7. The enum is serializable
' and mapped to an XML type, so it travels in service messages by member name.
Option Strict On
Option Explicit On

Namespace CredentialManagerService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("svcutil", "3.0.4506.648"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://credential.iasp.service.actividentity.com/")>  _
    Public Enum CredentialEnum
        
        id = 0
        
        type = 1
        
        state = 2
        
        created = 3
        
        modified = 4
        
        validityStart = 5
        
        validityEnd = 6
        
        parentSecurityModule = 7
    End Enum
End Namespace
