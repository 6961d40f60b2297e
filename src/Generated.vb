Imports System.Xml.Serialization

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:scthr:pain.001.001.03")>  _
Public Class GroupHeader32
    
    ''' <summary>
    ''' Fields map to the pain.001.001.03 namespace. Element names come from the property names, so
    ''' renaming a property changes the XML.
    ''' </summary>
    Private msgIdField As String
    
    ''' <summary>
    ''' An unset value is Date.MinValue and is still serialized.
    ''' </summary>
    Private creDtTmField As Date
    
    ''' <summary>
    ''' Kept as text, so callers format the count themselves; for example, three transactions become
    ''' "3".
    ''' </summary>
    Private nbOfTxsField As String
    
    ''' <summary>
    ''' With no CtrlSumSpecified member, XmlSerializer always writes this element, as 0 when unset.
    ''' </summary>
    Private ctrlSumField As Decimal
    
    ''' <summary>
    ''' Holds an instance of a class that declares no members, so when set it serializes as an empty
    ''' InitgPty element, and when left as Nothing the element is omitted.
    ''' </summary>
    Private initgPtyField As PartyIdentification32_1
    
    '''<remarks/>
    Public Property MsgId() As String
        Get
            ' Returns the stored string unchanged, with no trimming or length check, so the XML
            ' carries exactly what the caller assigned.
            Return Me.msgIdField
        End Get
        Set
            Me.msgIdField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property CreDtTm() As Date
        Get
            Return Me.creDtTmField
        End Get
        Set
            ' The Kind of the assigned Date decides how XmlSerializer writes the time: Utc gets a
            ' trailing Z, Local gets the machine's offset, and Unspecified gets no zone suffix.
            Me.creDtTmField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property NbOfTxs() As String
        Get
            Return Me.nbOfTxsField
        End Get
        Set
            ' Any string is accepted here, including Nothing or text that is not digits, so
            ' keeping this count in step with the real transactions is left to the caller.
            Me.nbOfTxsField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property CtrlSum() As Decimal
        Get
            Return Me.ctrlSumField
        End Get
        Set
            ' XmlSerializer writes the decimal with invariant culture and keeps its scale, so
            ' 10.50D appears as "10.50" while 10.5D appears as "10.5".
            Me.ctrlSumField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property InitgPty() As PartyIdentification32_1
        Get
            Return Me.initgPtyField
        End Get
        Set
            ' Stores the reference itself, so later changes made to that same object still show up
            ' when this header is serialized.
            Me.initgPtyField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:scthr:pain.001.001.03")>  _
Public Class FinancialInstitutionIdentification7_2
    
    ''' <summary>
    ''' Members left as Nothing are omitted from the XML.
    ''' </summary>
    Private bICField As String
    
    ''' <summary>
    ''' Its type declares no members, so a set value produces an empty ClrSysMmbId element and
    ''' nothing more.
    ''' </summary>
    Private clrSysMmbIdField As ClearingSystemMemberIdentification2
    
    ''' <summary>
    ''' Text put here goes into the Nm element, where XmlSerializer escapes characters such as &amp;
    ''' and &lt; on output.
    ''' </summary>
    Private nmField As String
    
    ''' <summary>
    ''' Like ClrSysMmbId, its type declares no members, so this element can only be present and
    ''' empty, or absent.
    ''' </summary>
    Private pstlAdrField As PostalAddress6
    
    '''<remarks/>
    Public Property BIC() As String
        Get
            Return Me.bICField
        End Get
        Set
            ' No format or length check is made on the code; whatever string is assigned is
            ' written as given.
            Me.bICField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ClrSysMmbId() As ClearingSystemMemberIdentification2
        Get
            Return Me.clrSysMmbIdField
        End Get
        Set
            Me.clrSysMmbIdField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Nm() As String
        Get
            Return Me.nmField
        End Get
        Set
            ' Assigning Nothing clears the name, and the Nm element is then left out on the next
            ' serialization.
            Me.nmField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property PstlAdr() As PostalAddress6
        Get
            Return Me.pstlAdrField
        End Get
        Set
            Me.pstlAdrField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:scthr:pain.001.001.03")>  _
Public Class PartyIdentification32_1
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:scthr:pain.001.001.03")>  _
Public Class ClearingSystemMemberIdentification2
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:scthr:pain.001.001.03")>  _
Public Class PostalAddress6
End Class
