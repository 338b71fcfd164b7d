' Turns one XML file into an in-memory object tree. Execute opens the file, lets XmlSerializer map
' the DATICEDI root element onto the nested classes declared below, and returns the filled root.
' The nested classes hold no logic of their own. XmlSerializer matches each XML element to a
' public property by its exact, case-sensitive name, descends into a nested class for each child
' element, and builds arrays from wrapper elements whose children carry the name given in
' XmlArrayItem. Under DATI sit lookup tables (mostly wrappers of TABELLA entries), the FORNITORI
' list, a CARATTERISTICHE_ARCHIVIO block and the ARTICOLO_TAB list. Each call creates its own
' serializer and tree, and no state is shared between calls.
Imports System.Xml.Serialization

''' <summary>
''' Outer class whose only method is Execute. The data classes are nested inside it, so code
''' elsewhere names them as OBLEREXCentroSudSerializzazioneXML.DATICEDI and so on. Every nested
''' class is Public and declares no constructor, which keeps the implicit parameterless constructor
''' that XmlSerializer needs. A constructor with parameters added to any of them would remove that
''' constructor unless a parameterless one is also written, and building the serializer would then
''' fail.
''' </summary>
Public Class OBLEREXCentroSudSerializzazioneXML
    ''' <summary>
    ''' Returns the deserialized root for the XML at FullFileName. A missing or unreadable file
    ''' makes the StreamReader constructor throw before any parsing starts. XML that does not fit
    ''' the classes makes Deserialize throw InvalidOperationException, with the underlying cause in
    ''' InnerException; examples are a root element not named DATICEDI, a number too large for its
    ''' field, or text in a numeric element. No partial tree is returned in either case.
    ''' </summary>
    Public Function Execute(FullFileName As String) As DATICEDI

        ' Declared outside the Using block so the result is still in scope after the reader is
        ' disposed at End Using.
        Dim datiCedi As DATICEDI
        ' True asks StreamReader to detect the encoding from a byte order mark; a file without one
        ' is decoded as UTF-8. The serializer then reads characters rather than bytes, so an
        ' encoding named in the XML declaration has no effect on decoding. Using closes the file
        ' even when Deserialize throws, so a failed parse does not leave it open.
        Using sr As IO.StreamReader = New IO.StreamReader(FullFileName, True)
            ' Built for the root type only. XmlSerializer reaches the nested classes through the
            ' property types, so a new class needs no registration here, only a public read/write
            ' property that refers to it. This constructor overload caches the serializer it
            ' generates for a type, so later calls reuse the first one's work.
            Dim xSerial As New XmlSerializer(GetType(DATICEDI))
            ' Deserialize returns Object, and this assignment depends on Visual Basic's implicit
            ' narrowing conversion, which is allowed only with Option Strict Off. The object
            ' produced is a DATICEDI because the serializer was built for that type. The whole
            ' file is read into the tree before this line completes.
            datiCedi = xSerial.Deserialize(sr)
        End Using

        ' The tree holds only data fields and keeps no reference to the reader or the file, so it
        ' stays valid after disposal.
        Return datiCedi

    End Function
    ' NOTA: il codice generato può richiedere .NET Framework 4.5 o versione successiva.
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True),
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=False)>
    Public Class DATICEDI

        ''' <summary>
        ''' The root's single DATI child. It stays Nothing when the XML root has no DATI element, so
        ''' callers must check it before reaching any table or item.
        ''' </summary>
        Private dATIField As DATICEDIDATI

        '''<remarks/>
        Public Property DATI() As DATICEDIDATI
            Get
                ' Returns the same DATICEDIDATI instance that Deserialize created, not a copy.
                Return Me.dATIField
            End Get
            Set
                Me.dATIField = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Container for every table and list in the file. A property marked XmlArrayItem maps a
    ''' wrapper element named after the property onto an array of that wrapper's children. For
    ''' example,
    ''' &lt;DEPOSITI&gt;&lt;TABELLA&gt;…&lt;/TABELLA&gt;&lt;TABELLA&gt;…&lt;/TABELLA&gt;&lt;/DEPOSITI&gt;
    ''' gives DEPOSITI a length of 2. A missing wrapper leaves the property Nothing, and an empty
    ''' wrapper gives an array of length 0, so loops over a table must handle both.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATI

        ''' <summary>
        ''' DEPOSITI entries have a String CODICE and a String DESCRIZIONE, so codes keep their
        ''' leading zeros exactly as written.
        ''' </summary>
        Private dEPOSITIField() As DATICEDIDATITABELLA
        ''' <summary>
        ''' TABELLA_BUYER entries use DATICEDIDATITABELLA1, whose children are CODICE_BUYER and
        ''' NOME_BUYER rather than CODICE and DESCRIZIONE, and whose code is a Byte.
        ''' </summary>
        Private tABELLA_BUYERField() As DATICEDIDATITABELLA1

        ''' <summary>
        ''' UNITA_DI_MISURA entries have the same shape as DEPOSITI entries but are a distinct
        ''' class, so an entry of one cannot be placed in an array of the other.
        ''' </summary>
        Private uNITA_DI_MISURAField() As DATICEDIDATITABELLA2

        ''' <summary>
        ''' ASSORTIMENTI here holds String codes, whereas
        ''' DATI_COMMERCIALI.ASSORTIMENTI.TABELLA.CODICE on each item is UShort. Matching them needs
        ''' a conversion: "012" here and 12 there are equal only once this side is parsed.
        ''' </summary>
        Private aSSORTIMENTIField() As DATICEDIDATITABELLA3

        ''' <summary>
        ''' REPARTI codes are Byte, while RIFERIMENTI_STATISTICI.reparto on each item is a String.
        ''' Comparing "05" with code 5 needs a parse or a format step.
        ''' </summary>
        Private rEPARTIField() As DATICEDIDATITABELLA4

        ''' <summary>
        ''' Not an array, unlike its neighbours. The REPARTI_BILANCE element maps to one object
        ''' holding a single TABELLA whose members are typed Object.
        ''' </summary>
        Private rEPARTI_BILANCEField As DATICEDIDATIREPARTI_BILANCE

        ''' <summary>
        ''' REPARTI_CASSE codes are Integer, the same type as RIFERIMENTI_STATISTICI.reparto_casse
        ''' on each item, so the two compare without conversion.
        ''' </summary>
        Private rEPARTI_CASSEField() As DATICEDIDATITABELLA5

        ''' <summary>
        ''' FAMIGLIE codes are UShort (0 to 65535), while an item's famiglia is a String. Table code
        ''' 12 equals the text "12" or "012" only after parsing.
        ''' </summary>
        Private fAMIGLIEField() As DATICEDIDATITABELLA6

        ''' <summary>
        ''' SOTTOFAMIGLIE codes are UInteger (0 to 4294967295). A negative value in the XML cannot
        ''' be parsed into it and makes the whole deserialization throw.
        ''' </summary>
        Private sOTTOFAMIGLIEField() As DATICEDIDATITABELLA7

        ''' <summary>
        ''' Typed Object and carrying no XmlArrayItem, so the serializer does not turn the element's
        ''' content into a string or a typed table. Whatever it builds for untyped content ends up
        ''' here and must be inspected by runtime type before use.
        ''' </summary>
        Private cATEGORIE_STATISTICHEField As Object

        ''' <summary>
        ''' CATEGORIE_MERCEOLOGICHE entries keep String codes, the same type as
        ''' CATEGORIA_MERCEOLOGICA on each item, so they compare as text. "01" and "1" are therefore
        ''' different codes.
        ''' </summary>
        Private cATEGORIE_MERCEOLOGICHEField() As DATICEDIDATITABELLA8

        ''' <summary>
        ''' ECR_LIVELLO_1 to ECR_LIVELLO_4 each use their own class with String CODICE and
        ''' DESCRIZIONE. Each item's RIFERIMENTI_STATISTICI carries one String per level, so codes
        ''' compare as exact text.
        ''' </summary>
        Private eCR_LIVELLO_1Field() As DATICEDIDATITABELLA9

        Private eCR_LIVELLO_2Field() As DATICEDIDATITABELLA10

        Private eCR_LIVELLO_3Field() As DATICEDIDATITABELLA11

        Private eCR_LIVELLO_4Field() As DATICEDIDATITABELLA12

        ''' <summary>
        ''' IVA entries carry a UShort CODICE and a Byte ALIQUOTA. ANAGRAFICA_ARTICOLO.codice_iva is
        ''' also UShort, so the two codes compare directly, whereas ANAGRAFICA_ARTICOLO.aliquota_iva
        ''' is a String.
        ''' </summary>
        Private iVAField() As DATICEDIDATITABELLA13

        ''' <summary>
        ''' TIPI_LISTINI entries add an IVA_TIPO string to the usual code and description.
        ''' </summary>
        Private tIPI_LISTINIField() As DATICEDIDATITABELLA14

        ''' <summary>
        ''' The FORNITORI wrapper holds ANAGRAFICA_FORNITORE children rather than TABELLA, as set by
        ''' the XmlArrayItem on its property. TABELLA children in this wrapper would not be read
        ''' into the array.
        ''' </summary>
        Private fORNITORIField() As DATICEDIDATIANAGRAFICA_FORNITORE

        ''' <summary>
        ''' A single object rather than an array. It stays Nothing when the element is absent.
        ''' </summary>
        Private cARATTERISTICHE_ARCHIVIOField As DATICEDIDATICARATTERISTICHE_ARCHIVIO

        ''' <summary>
        ''' Wrapper ARTICOLO_TAB with ARTICOLO children. Deserialize builds the whole tree before
        ''' returning, so every ARTICOLO is held in memory at once and file size sets memory use.
        ''' </summary>
        Private aRTICOLO_TABField() As DATICEDIDATIARTICOLO

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property DEPOSITI() As DATICEDIDATITABELLA()
            Get
                ' Returns the array reference itself. Changes made to its elements through one
                ' holder are seen by every other holder of this DATICEDIDATI.
                Return Me.dEPOSITIField
            End Get
            Set
                ' Assigning here replaces the whole table; the serializer also uses this setter to
                ' store the array it built from the wrapper.
                Me.dEPOSITIField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property TABELLA_BUYER() As DATICEDIDATITABELLA1()
            Get
                ' Nothing when TABELLA_BUYER is absent from the XML, and length 0 when the wrapper
                ' has no TABELLA children.
                Return Me.tABELLA_BUYERField
            End Get
            Set
                Me.tABELLA_BUYERField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property UNITA_DI_MISURA() As DATICEDIDATITABELLA2()
            Get
                Return Me.uNITA_DI_MISURAField
            End Get
            Set
                Me.uNITA_DI_MISURAField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property ASSORTIMENTI() As DATICEDIDATITABELLA3()
            Get
                Return Me.aSSORTIMENTIField
            End Get
            Set
                Me.aSSORTIMENTIField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property REPARTI() As DATICEDIDATITABELLA4()
            Get
                Return Me.rEPARTIField
            End Get
            Set
                Me.rEPARTIField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property REPARTI_BILANCE() As DATICEDIDATIREPARTI_BILANCE
            Get
                ' Nothing when REPARTI_BILANCE is absent. An empty <REPARTI_BILANCE/> yields an
                ' object whose TABELLA is Nothing, so both levels need checking.
                Return Me.rEPARTI_BILANCEField
            End Get
            Set
                Me.rEPARTI_BILANCEField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property REPARTI_CASSE() As DATICEDIDATITABELLA5()
            Get
                ' Entries come back in document order, so index 0 is the first TABELLA inside
                ' REPARTI_CASSE.
                Return Me.rEPARTI_CASSEField
            End Get
            Set
                Me.rEPARTI_CASSEField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property FAMIGLIE() As DATICEDIDATITABELLA6()
            Get
                Return Me.fAMIGLIEField
            End Get
            Set
                Me.fAMIGLIEField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property SOTTOFAMIGLIE() As DATICEDIDATITABELLA7()
            Get
                Return Me.sOTTOFAMIGLIEField
            End Get
            Set
                Me.sOTTOFAMIGLIEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property CATEGORIE_STATISTICHE() As Object
            Get
                ' Returns the raw Object. A caller expecting text must test the runtime type
                ' first, because this value is not a String.
                Return Me.cATEGORIE_STATISTICHEField
            End Get
            Set
                Me.cATEGORIE_STATISTICHEField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property CATEGORIE_MERCEOLOGICHE() As DATICEDIDATITABELLA8()
            Get
                Return Me.cATEGORIE_MERCEOLOGICHEField
            End Get
            Set
                Me.cATEGORIE_MERCEOLOGICHEField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property ECR_LIVELLO_1() As DATICEDIDATITABELLA9()
            Get
                Return Me.eCR_LIVELLO_1Field
            End Get
            Set
                Me.eCR_LIVELLO_1Field = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property ECR_LIVELLO_2() As DATICEDIDATITABELLA10()
            Get
                Return Me.eCR_LIVELLO_2Field
            End Get
            Set
                Me.eCR_LIVELLO_2Field = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property ECR_LIVELLO_3() As DATICEDIDATITABELLA11()
            Get
                Return Me.eCR_LIVELLO_3Field
            End Get
            Set
                Me.eCR_LIVELLO_3Field = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property ECR_LIVELLO_4() As DATICEDIDATITABELLA12()
            Get
                Return Me.eCR_LIVELLO_4Field
            End Get
            Set
                Me.eCR_LIVELLO_4Field = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property IVA() As DATICEDIDATITABELLA13()
            Get
                ' Entries are not de-duplicated. Two TABELLA children with the same CODICE both
                ' appear, so a lookup must choose which one wins.
                Return Me.iVAField
            End Get
            Set
                Me.iVAField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property TIPI_LISTINI() As DATICEDIDATITABELLA14()
            Get
                Return Me.tIPI_LISTINIField
            End Get
            Set
                Me.tIPI_LISTINIField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("ANAGRAFICA_FORNITORE", IsNullable:=False)>
        Public Property FORNITORI() As DATICEDIDATIANAGRAFICA_FORNITORE()
            Get
                ' Nothing when FORNITORI is absent from the XML.
                Return Me.fORNITORIField
            End Get
            Set
                Me.fORNITORIField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property CARATTERISTICHE_ARCHIVIO() As DATICEDIDATICARATTERISTICHE_ARCHIVIO
            Get
                ' Nothing when the XML has no CARATTERISTICHE_ARCHIVIO element, so reading
                ' VERSIONE or the creation fields must be guarded.
                Return Me.cARATTERISTICHE_ARCHIVIOField
            End Get
            Set
                Me.cARATTERISTICHE_ARCHIVIOField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("ARTICOLO", IsNullable:=False)>
        Public Property ARTICOLO_TAB() As DATICEDIDATIARTICOLO()
            Get
                ' Nothing when there is no ARTICOLO_TAB wrapper, and length 0 when the wrapper is
                ' empty. Code iterating the items must treat both cases as no items.
                Return Me.aRTICOLO_TABField
            End Get
            Set
                Me.aRTICOLO_TABField = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Entry type for DEPOSITI. This class applies no validation or conversion; both members take
    ''' the element text as read. AnonymousType:=True affects schema generation only, while element
    ''' names still come from the property names.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA

        ''' <summary>
        ''' Text keeps leading zeros, so &lt;CODICE&gt;007&lt;/CODICE&gt; stays "007". A missing
        ''' element leaves Nothing, and an empty one gives an empty string.
        ''' </summary>
        Private cODICEField As String

        Private dESCRIZIONEField As String

        Public Property CODICE() As String
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Entry type for TABELLA_BUYER. Unlike the other entry types, its children are named
    ''' CODICE_BUYER and NOME_BUYER.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA1

        ''' <summary>
        ''' Byte accepts 0 to 255. A value of 256, a negative value or an empty
        ''' &lt;CODICE_BUYER/&gt; makes Deserialize throw for the whole file, and "007" is read as
        ''' 7. A missing element leaves 0, which cannot be told apart from an explicit 0.
        ''' DATI_COMMERCIALI.CODICE_BUYER on items is UShort, so an item value above 255 has no
        ''' entry here that can equal it.
        ''' </summary>
        Private cODICE_BUYERField As Byte

        Private nOME_BUYERField As String

        '''<remarks/>
        Public Property CODICE_BUYER() As Byte
            Get
                Return Me.cODICE_BUYERField
            End Get
            Set
                Me.cODICE_BUYERField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property NOME_BUYER() As String
            Get
                Return Me.nOME_BUYERField
            End Get
            Set
                Me.nOME_BUYERField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Entry type for UNITA_DI_MISURA: String CODICE and DESCRIZIONE, kept as written.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA2

        ''' <summary>
        ''' Left as text, so a code such as "KG" and one such as "01" are both kept unchanged.
        ''' </summary>
        Private cODICEField As String

        Private dESCRIZIONEField As String

        Public Property CODICE() As String
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Entry type for the top-level ASSORTIMENTI table. Codes are text here but UShort in an item's
    ''' ASSORTIMENTI.TABELLA, so "0012" here matches item code 12 only after parsing.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA3

        ''' <summary>
        ''' Text code. A missing element leaves Nothing, and an empty one gives an empty string.
        ''' </summary>
        Private cODICEField As String

        Private dESCRIZIONEField As String

        Public Property CODICE() As String
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Entry type for REPARTI, whose CODICE is a Byte rather than text.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA4

        ''' <summary>
        ''' Byte parsing drops leading zeros, so "005" becomes 5. Values above 255 or non-digit text
        ''' make the whole deserialization throw, and a missing element leaves 0.
        ''' </summary>
        Private cODICEField As Byte

        Private dESCRIZIONEField As String

        Public Property CODICE() As Byte
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Holds exactly one TABELLA. It is not an array, so a source with several TABELLA children
    ''' under REPARTI_BILANCE cannot be fully represented by this shape.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIREPARTI_BILANCE

        ''' <summary>
        ''' Nothing when REPARTI_BILANCE has no TABELLA child.
        ''' </summary>
        Private tABELLAField As DATICEDIDATIREPARTI_BILANCETABELLA

        '''<remarks/>
        Public Property TABELLA() As DATICEDIDATIREPARTI_BILANCETABELLA
            Get
                Return Me.tABELLAField
            End Get
            Set
                Me.tABELLAField = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The single REPARTI_BILANCE entry. Both members are typed Object, so their content is not
    ''' converted to text or numbers.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIREPARTI_BILANCETABELLA

        ''' <summary>
        ''' Object rather than a number or string. Compare it with other codes only after checking
        ''' its runtime type, because the serializer does not produce a String here.
        ''' </summary>
        Private cODICEField As Object

        Private dESCRIZIONEField As Object

        '''<remarks/>
        Public Property CODICE() As Object
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As Object
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Entry type for REPARTI_CASSE, with a signed Integer code.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA5

        ''' <summary>
        ''' Integer is signed, so negative codes such as -1 parse without error, and values up to
        ''' 2147483647 fit. A missing element leaves 0.
        ''' </summary>
        Private cODICEField As Integer

        Private dESCRIZIONEField As String

        '''<remarks/>
        Public Property CODICE() As Integer
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Entry type for FAMIGLIE, with a UShort code.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA6

        ''' <summary>
        ''' UShort accepts 0 to 65535. A value such as 70000 or -1 makes Deserialize throw, and
        ''' "0012" is read as 12.
        ''' </summary>
        Private cODICEField As UShort

        Private dESCRIZIONEField As String

        '''<remarks/>
        Public Property CODICE() As UShort
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Entry type for SOTTOFAMIGLIE, with a UInteger code.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA7

        ''' <summary>
        ''' UInteger accepts 0 to 4294967295 but no sign. Item RIFERIMENTI_STATISTICI.sottofamiglia
        ''' is a String, so comparisons need a parse.
        ''' </summary>
        Private cODICEField As UInteger

        Private dESCRIZIONEField As String

        '''<remarks/>
        Public Property CODICE() As UInteger
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Entry type for CATEGORIE_MERCEOLOGICHE, with text code and description.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA8

        ''' <summary>
        ''' Text code, compared as written; the String CATEGORIA_MERCEOLOGICA on each item uses the
        ''' same type.
        ''' </summary>
        Private cODICEField As String

        Private dESCRIZIONEField As String

        Public Property CODICE() As String
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Entry type for ECR_LIVELLO_1, with text code and description.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA9

        Private cODICEField As String

        Private dESCRIZIONEField As String

        Public Property CODICE() As String
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Entry type for ECR_LIVELLO_2, with the same members as the other ECR levels.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA10

        Private cODICEField As String

        Private dESCRIZIONEField As String

        Public Property CODICE() As String
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Entry type for ECR_LIVELLO_3, with the same members as the other ECR levels.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA11

        Private cODICEField As String

        Private dESCRIZIONEField As String

        Public Property CODICE() As String
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Entry type for ECR_LIVELLO_4, with the same members as the other ECR levels.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA12

        Private cODICEField As String

        Private dESCRIZIONEField As String

        Public Property CODICE() As String
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Entry type for IVA, the only table entry here with a third numeric member.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA13

        ''' <summary>
        ''' UShort code, the same type as ANAGRAFICA_ARTICOLO.codice_iva, so an item's code equals a
        ''' table code with no conversion.
        ''' </summary>
        Private cODICEField As UShort

        Private dESCRIZIONEField As String

        ''' <summary>
        ''' Byte accepts whole numbers 0 to 255 only. A value written with a decimal point, such as
        ''' "4.5" or "22.00", cannot be parsed and aborts the whole deserialization.
        ''' ANAGRAFICA_ARTICOLO.aliquota_iva is a String and may therefore carry such decimal text.
        ''' </summary>
        Private aLIQUOTAField As Byte

        '''<remarks/>
        Public Property CODICE() As UShort
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property ALIQUOTA() As Byte
            Get
                Return Me.aLIQUOTAField
            End Get
            Set
                Me.aLIQUOTAField = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Entry type for TIPI_LISTINI: code, description and IVA_TIPO, all kept as text.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATITABELLA14

        Private cODICEField As String

        Private dESCRIZIONEField As String

        ''' <summary>
        ''' Text with no check against the IVA table. Whether it matches an IVA CODICE (a UShort) is
        ''' left to the caller, who must parse it first.
        ''' </summary>
        Private iVA_TIPOField As String

        Public Property CODICE() As String
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE() As String
            Get
                Return Me.dESCRIZIONEField
            End Get
            Set
                Me.dESCRIZIONEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property IVA_TIPO() As String
            Get
                Return Me.iVA_TIPOField
            End Get
            Set
                Me.iVA_TIPOField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' One ANAGRAFICA_FORNITORE element. Several property names are lowercase, and element matching
    ''' is case-sensitive, so &lt;CODICE_FORNITORE&gt; would not fill codice_fornitore.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIANAGRAFICA_FORNITORE

        ''' <summary>
        ''' UInteger, so "000123" is read as 123. ANAGRAFICA_ARTICOLO.codice_fornitore on items is a
        ''' String that keeps its zeros, so matching the two needs a parse of the item side.
        ''' </summary>
        Private codice_fornitoreField As UInteger

        Private ragione_socialeField As String

        Private indirizzoField As String

        Private cittaField As String

        ''' <summary>
        ''' CAP is text, so a value such as "01234" keeps its leading zero, which a numeric type
        ''' would drop.
        ''' </summary>
        Private cAPField As String

        Private provinciaField As String

        ''' <summary>
        ''' Contact and tax fields are plain strings with no format checks. An empty element gives
        ''' an empty string, and a missing one gives Nothing.
        ''' </summary>
        Private tELEFONO_UFFICIOField As String

        Private codice_fiscaleField As String

        ''' <summary>
        ''' Kept as text, so a value beginning with zeros keeps them.
        ''' </summary>
        Private partita_ivaField As String

        '''<remarks/>
        Public Property codice_fornitore() As UInteger
            Get
                Return Me.codice_fornitoreField
            End Get
            Set
                Me.codice_fornitoreField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property ragione_sociale() As String
            Get
                Return Me.ragione_socialeField
            End Get
            Set
                Me.ragione_socialeField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property indirizzo() As String
            Get
                Return Me.indirizzoField
            End Get
            Set
                Me.indirizzoField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property citta() As String
            Get
                Return Me.cittaField
            End Get
            Set
                Me.cittaField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property CAP() As String
            Get
                Return Me.cAPField
            End Get
            Set
                Me.cAPField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property provincia() As String
            Get
                Return Me.provinciaField
            End Get
            Set
                Me.provinciaField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property TELEFONO_UFFICIO() As String
            Get
                Return Me.tELEFONO_UFFICIOField
            End Get
            Set
                Me.tELEFONO_UFFICIOField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property codice_fiscale() As String
            Get
                Return Me.codice_fiscaleField
            End Get
            Set
                Me.codice_fiscaleField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property partita_iva() As String
            Get
                Return Me.partita_ivaField
            End Get
            Set
                Me.partita_ivaField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' A single block in DATI. Apart from VERSIONE, every member is a string, so dates and times
    ''' arrive unparsed.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATICARATTERISTICHE_ARCHIVIO

        ''' <summary>
        ''' Decimal parsing uses the invariant format: "1.5" gives 1.5, but "1,5" makes the whole
        ''' deserialization throw. A missing element leaves 0.
        ''' </summary>
        Private vERSIONEField As Decimal

        ''' <summary>
        ''' Kept as text, so any date layout is accepted and no date check takes place.
        ''' </summary>
        Private dATA_VERSIONEField As String

        Private tIPO_AZIONEField As String

        Private lINK_TRACCIATOField As String

        Private sITO_WEBField As String

        Private mAIL_ASSISTENZAField As String

        ''' <summary>
        ''' DATA_CREAZIONE and ORA_CREAZIONE are separate strings. Building a single timestamp means
        ''' the caller parses and combines both.
        ''' </summary>
        Private dATA_CREAZIONEField As String

        Private oRA_CREAZIONEField As String

        ''' <summary>
        ''' Text as written, with no validation against any currency list.
        ''' </summary>
        Private vALUTAField As String

        Public Property VERSIONE() As Decimal
            Get
                Return Me.vERSIONEField
            End Get
            Set
                Me.vERSIONEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DATA_VERSIONE() As String
            Get
                Return Me.dATA_VERSIONEField
            End Get
            Set
                Me.dATA_VERSIONEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property TIPO_AZIONE() As String
            Get
                Return Me.tIPO_AZIONEField
            End Get
            Set
                Me.tIPO_AZIONEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property LINK_TRACCIATO() As String
            Get
                Return Me.lINK_TRACCIATOField
            End Get
            Set
                Me.lINK_TRACCIATOField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property SITO_WEB() As String
            Get
                Return Me.sITO_WEBField
            End Get
            Set
                Me.sITO_WEBField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property MAIL_ASSISTENZA() As String
            Get
                Return Me.mAIL_ASSISTENZAField
            End Get
            Set
                Me.mAIL_ASSISTENZAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DATA_CREAZIONE() As String
            Get
                Return Me.dATA_CREAZIONEField
            End Get
            Set
                Me.dATA_CREAZIONEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property ORA_CREAZIONE() As String
            Get
                Return Me.oRA_CREAZIONEField
            End Get
            Set
                Me.oRA_CREAZIONEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property VALUTA() As String
            Get
                Return Me.vALUTAField
            End Get
            Set
                Me.vALUTAField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' One item in ARTICOLO_TAB: an identifier plus two child blocks. Either block is Nothing when
    ''' its element is missing.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIARTICOLO

        ''' <summary>
        ''' Text identifier, so leading zeros and letters are preserved. No uniqueness across items
        ''' is enforced.
        ''' </summary>
        Private cODICE_INTERNO_CEDIField As String

        ''' <summary>
        ''' The property is written [DATE] because Date is a Visual Basic keyword. The brackets are
        ''' not part of the name, so the element read is DATE.
        ''' </summary>
        Private dATEField As DATICEDIDATIARTICOLODATE

        Private dATI_COMMERCIALIField As DATICEDIDATIARTICOLODATI_COMMERCIALI

        '''<remarks/>
        Public Property CODICE_INTERNO_CEDI() As String
            Get
                Return Me.cODICE_INTERNO_CEDIField
            End Get
            Set
                Me.cODICE_INTERNO_CEDIField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property [DATE]() As DATICEDIDATIARTICOLODATE
            Get
                Return Me.dATEField
            End Get
            Set
                Me.dATEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DATI_COMMERCIALI() As DATICEDIDATIARTICOLODATI_COMMERCIALI
            Get
                Return Me.dATI_COMMERCIALIField
            End Get
            Set
                Me.dATI_COMMERCIALIField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Date fields for one item. All except data_inizio_eliminazione are strings, so no date
    ''' parsing or range check happens at load.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIARTICOLODATE

        ''' <summary>
        ''' Text as written. Ordering items by it requires parsing, because string order matches
        ''' date order only for layouts such as year-month-day.
        ''' </summary>
        Private dATA_ULTIMA_MODIFICA_ANAGRAFICAField As String

        Private data_inizio_validitaField As String

        ''' <summary>
        ''' data_inizio_validita and data_fine_validita are independent strings, and nothing checks
        ''' that the start comes before the end.
        ''' </summary>
        Private data_fine_validitaField As String

        ''' <summary>
        ''' Object rather than a string, so its content is left unconverted and must be type-checked
        ''' before use.
        ''' </summary>
        Private data_inizio_eliminazioneField As Object

        Private dATA_DI_SCADENZAField As String

        '''<remarks/>
        Public Property DATA_ULTIMA_MODIFICA_ANAGRAFICA() As String
            Get
                Return Me.dATA_ULTIMA_MODIFICA_ANAGRAFICAField
            End Get
            Set
                Me.dATA_ULTIMA_MODIFICA_ANAGRAFICAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property data_inizio_validita() As String
            Get
                Return Me.data_inizio_validitaField
            End Get
            Set
                Me.data_inizio_validitaField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property data_fine_validita() As String
            Get
                Return Me.data_fine_validitaField
            End Get
            Set
                Me.data_fine_validitaField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property data_inizio_eliminazione() As Object
            Get
                Return Me.data_inizio_eliminazioneField
            End Get
            Set
                Me.data_inizio_eliminazioneField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DATA_DI_SCADENZA() As String
            Get
                Return Me.dATA_DI_SCADENZAField
            End Get
            Set
                Me.dATA_DI_SCADENZAField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Commercial block of one item. It mixes numeric codes, text values, Object members, two
    ''' single-entry blocks and three arrays: DEPOSITI, LISTINI and LISTA_EAN.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIARTICOLODATI_COMMERCIALI

        ''' <summary>
        ''' UShort (0 to 65535), wider than the Byte CODICE_BUYER in TABELLA_BUYER. Comparing them
        ''' needs widening of the table side.
        ''' </summary>
        Private cODICE_BUYERField As UShort

        ''' <summary>
        ''' Wrapper DEPOSITI with TABELLA children that carry only a CODICE. These codes are text,
        ''' like the top-level DEPOSITI codes.
        ''' </summary>
        Private dEPOSITIField() As DATICEDIDATIARTICOLODATI_COMMERCIALITABELLA

        ''' <summary>
        ''' Object members such as this one are not converted, so their content must be type-checked
        ''' before it is read as text or a number.
        ''' </summary>
        Private aNTICIPAZIONE_PREMIO_FATTURAField As Object

        ''' <summary>
        ''' Percentages are kept as text and never parsed here. The caller chooses the culture,
        ''' since "10.5" and "10,5" parse differently.
        ''' </summary>
        Private pREMIO_INC_FINE_ANNO_PERCENTUALEField As String

        Private pREMIO_COND_FINE_ANNO_PERCENTUALEField As String

        Private valore_costo_trasportoField As Object

        Private costo_trasporto_fornitoreField As Object

        ''' <summary>
        ''' quotacosto_accise, quotacosto_trasporto and quotacosto_conai are text. Any arithmetic on
        ''' them needs a parse with an explicit culture.
        ''' </summary>
        Private quotacosto_acciseField As String

        Private quotacosto_trasportoField As String

        Private quotacosto_conaiField As String

        Private aRTICOLO_DI_RIFATTURAZIONEField As Object

        Private aRTICOLO_TRASFERITOField As String

        Private aRTICOLO_CESTOField As Object

        ''' <summary>
        ''' A single object holding one TABELLA, not an array, so an item carries at most one
        ''' ASSORTIMENTI code in this shape.
        ''' </summary>
        Private aSSORTIMENTIField As DATICEDIDATIARTICOLODATI_COMMERCIALIASSORTIMENTI

        ''' <summary>
        ''' A single object holding one TABELLA with a text code, shaped like ASSORTIMENTI but with
        ''' a different code type.
        ''' </summary>
        Private pDVField As DATICEDIDATIARTICOLODATI_COMMERCIALIPDV

        ''' <summary>
        ''' Wrapper LISTINI with LISTINO children. It is Nothing when absent and has length 0 when
        ''' empty.
        ''' </summary>
        Private lISTINIField() As DATICEDIDATIARTICOLODATI_COMMERCIALILISTINO

        ''' <summary>
        ''' Descriptive and logistic fields of the item. This object is Nothing when
        ''' ANAGRAFICA_ARTICOLO is absent.
        ''' </summary>
        Private aNAGRAFICA_ARTICOLOField As DATICEDIDATIARTICOLODATI_COMMERCIALIANAGRAFICA_ARTICOLO

        ''' <summary>
        ''' Codes that can be matched against the top-level tables. Their types differ from the
        ''' tables in several places, as noted on each field.
        ''' </summary>
        Private rIFERIMENTI_STATISTICIField As DATICEDIDATIARTICOLODATI_COMMERCIALIRIFERIMENTI_STATISTICI

        ''' <summary>
        ''' Wrapper LISTA_EAN with EAN children, so one item can carry several codes, in document
        ''' order.
        ''' </summary>
        Private lISTA_EANField() As DATICEDIDATIARTICOLODATI_COMMERCIALIEAN

        '''<remarks/>
        Public Property CODICE_BUYER() As UShort
            Get
                Return Me.cODICE_BUYERField
            End Get
            Set
                Me.cODICE_BUYERField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("TABELLA", IsNullable:=False)>
        Public Property DEPOSITI() As DATICEDIDATIARTICOLODATI_COMMERCIALITABELLA()
            Get
                ' Nothing when the item has no DEPOSITI wrapper, which is a different case from an
                ' empty wrapper of length 0.
                Return Me.dEPOSITIField
            End Get
            Set
                Me.dEPOSITIField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property ANTICIPAZIONE_PREMIO_FATTURA() As Object
            Get
                Return Me.aNTICIPAZIONE_PREMIO_FATTURAField
            End Get
            Set
                Me.aNTICIPAZIONE_PREMIO_FATTURAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property PREMIO_INC_FINE_ANNO_PERCENTUALE() As String
            Get
                Return Me.pREMIO_INC_FINE_ANNO_PERCENTUALEField
            End Get
            Set
                Me.pREMIO_INC_FINE_ANNO_PERCENTUALEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property PREMIO_COND_FINE_ANNO_PERCENTUALE() As String
            Get
                Return Me.pREMIO_COND_FINE_ANNO_PERCENTUALEField
            End Get
            Set
                Me.pREMIO_COND_FINE_ANNO_PERCENTUALEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property valore_costo_trasporto() As Object
            Get
                Return Me.valore_costo_trasportoField
            End Get
            Set
                Me.valore_costo_trasportoField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property costo_trasporto_fornitore() As Object
            Get
                Return Me.costo_trasporto_fornitoreField
            End Get
            Set
                Me.costo_trasporto_fornitoreField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property quotacosto_accise() As String
            Get
                Return Me.quotacosto_acciseField
            End Get
            Set
                Me.quotacosto_acciseField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property quotacosto_trasporto() As String
            Get
                Return Me.quotacosto_trasportoField
            End Get
            Set
                Me.quotacosto_trasportoField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property quotacosto_conai() As String
            Get
                Return Me.quotacosto_conaiField
            End Get
            Set
                Me.quotacosto_conaiField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property ARTICOLO_DI_RIFATTURAZIONE() As Object
            Get
                Return Me.aRTICOLO_DI_RIFATTURAZIONEField
            End Get
            Set
                Me.aRTICOLO_DI_RIFATTURAZIONEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property ARTICOLO_TRASFERITO() As String
            Get
                Return Me.aRTICOLO_TRASFERITOField
            End Get
            Set
                Me.aRTICOLO_TRASFERITOField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property ARTICOLO_CESTO() As Object
            Get
                Return Me.aRTICOLO_CESTOField
            End Get
            Set
                Me.aRTICOLO_CESTOField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property ASSORTIMENTI() As DATICEDIDATIARTICOLODATI_COMMERCIALIASSORTIMENTI
            Get
                Return Me.aSSORTIMENTIField
            End Get
            Set
                Me.aSSORTIMENTIField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property PDV() As DATICEDIDATIARTICOLODATI_COMMERCIALIPDV
            Get
                Return Me.pDVField
            End Get
            Set
                Me.pDVField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("LISTINO", IsNullable:=False)>
        Public Property LISTINI() As DATICEDIDATIARTICOLODATI_COMMERCIALILISTINO()
            Get
                Return Me.lISTINIField
            End Get
            Set
                Me.lISTINIField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property ANAGRAFICA_ARTICOLO() As DATICEDIDATIARTICOLODATI_COMMERCIALIANAGRAFICA_ARTICOLO
            Get
                Return Me.aNAGRAFICA_ARTICOLOField
            End Get
            Set
                Me.aNAGRAFICA_ARTICOLOField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property RIFERIMENTI_STATISTICI() As DATICEDIDATIARTICOLODATI_COMMERCIALIRIFERIMENTI_STATISTICI
            Get
                Return Me.rIFERIMENTI_STATISTICIField
            End Get
            Set
                Me.rIFERIMENTI_STATISTICIField = Value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("EAN", IsNullable:=False)>
        Public Property LISTA_EAN() As DATICEDIDATIARTICOLODATI_COMMERCIALIEAN()
            Get
                Return Me.lISTA_EANField
            End Get
            Set
                Me.lISTA_EANField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' A DEPOSITI entry inside an item: code only, without a description.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIARTICOLODATI_COMMERCIALITABELLA

        ''' <summary>
        ''' Text, so it compares directly with the String CODICE of the top-level DEPOSITI entries.
        ''' </summary>
        Private cODICEField As String

        '''<remarks/>
        Public Property CODICE() As String
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Wrapper for the item's single ASSORTIMENTI TABELLA.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIARTICOLODATI_COMMERCIALIASSORTIMENTI

        Private tABELLAField As DATICEDIDATIARTICOLODATI_COMMERCIALIASSORTIMENTITABELLA

        '''<remarks/>
        Public Property TABELLA() As DATICEDIDATIARTICOLODATI_COMMERCIALIASSORTIMENTITABELLA
            Get
                Return Me.tABELLAField
            End Get
            Set
                Me.tABELLAField = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The TABELLA inside an item's ASSORTIMENTI.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIARTICOLODATI_COMMERCIALIASSORTIMENTITABELLA

        ''' <summary>
        ''' UShort, while top-level ASSORTIMENTI codes are text. Item code 12 matches a table entry
        ''' "12" or "0012" only after parsing.
        ''' </summary>
        Private cODICEField As UShort

        '''<remarks/>
        Public Property CODICE() As UShort
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Wrapper for the item's single PDV TABELLA.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIARTICOLODATI_COMMERCIALIPDV

        Private tABELLAField As DATICEDIDATIARTICOLODATI_COMMERCIALIPDVTABELLA

        '''<remarks/>
        Public Property TABELLA() As DATICEDIDATIARTICOLODATI_COMMERCIALIPDVTABELLA
            Get
                Return Me.tABELLAField
            End Get
            Set
                Me.tABELLAField = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The TABELLA inside an item's PDV.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIARTICOLODATI_COMMERCIALIPDVTABELLA

        ''' <summary>
        ''' Text code kept as written.
        ''' </summary>
        Private cODICEField As String

        '''<remarks/>
        Public Property CODICE() As String
            Get
                Return Me.cODICEField
            End Get
            Set
                Me.cODICEField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' One LISTINO entry. Apart from AREA_DI_COMPETENZA, every member is text, so values, dates and
    ''' flags reach the caller unparsed.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIARTICOLODATI_COMMERCIALILISTINO

        ''' <summary>
        ''' Object, so its content is not converted to text.
        ''' </summary>
        Private aREA_DI_COMPETENZAField As Object

        ''' <summary>
        ''' Text. Whether it matches a TIPI_LISTINI CODICE is not checked here.
        ''' </summary>
        Private tIPO_LISTINOField As String

        Private oPPORTUNITAField As String

        Private cODICE_LISTINOField As String

        ''' <summary>
        ''' A value kept as text. "12.50" and "12,50" both load, and the caller must parse with the
        ''' right culture before any arithmetic.
        ''' </summary>
        Private vALOREField As String

        ''' <summary>
        ''' DATA_INIZIO_VALIDITA and DATA_FINE_VALIDITA are unparsed strings, and no check relates
        ''' one to the other.
        ''' </summary>
        Private dATA_INIZIO_VALIDITAField As String

        Private dATA_FINE_VALIDITAField As String

        ''' <summary>
        ''' Text flag, not a Boolean, so the values it may take are not restricted here.
        ''' </summary>
        Private fLAG_PROMOField As String

        Private cODICE_PROMOField As String

        '''<remarks/>
        Public Property AREA_DI_COMPETENZA() As Object
            Get
                Return Me.aREA_DI_COMPETENZAField
            End Get
            Set
                Me.aREA_DI_COMPETENZAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property TIPO_LISTINO() As String
            Get
                Return Me.tIPO_LISTINOField
            End Get
            Set
                Me.tIPO_LISTINOField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property OPPORTUNITA() As String
            Get
                Return Me.oPPORTUNITAField
            End Get
            Set
                Me.oPPORTUNITAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property CODICE_LISTINO() As String
            Get
                Return Me.cODICE_LISTINOField
            End Get
            Set
                Me.cODICE_LISTINOField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property VALORE() As String
            Get
                Return Me.vALOREField
            End Get
            Set
                Me.vALOREField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DATA_INIZIO_VALIDITA() As String
            Get
                Return Me.dATA_INIZIO_VALIDITAField
            End Get
            Set
                Me.dATA_INIZIO_VALIDITAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DATA_FINE_VALIDITA() As String
            Get
                Return Me.dATA_FINE_VALIDITAField
            End Get
            Set
                Me.dATA_FINE_VALIDITAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property FLAG_PROMO() As String
            Get
                Return Me.fLAG_PROMOField
            End Get
            Set
                Me.fLAG_PROMOField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property CODICE_PROMO() As String
            Get
                Return Me.cODICE_PROMOField
            End Get
            Set
                Me.cODICE_PROMOField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Descriptive and logistic data of one item. Numeric-looking fields are mostly strings and
    ''' several are Object, so only codice_iva is converted at load.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIARTICOLODATI_COMMERCIALIANAGRAFICA_ARTICOLO

        Private codice_alternativoField As String

        ''' <summary>
        ''' Text, while ANAGRAFICA_FORNITORE.codice_fornitore is UInteger. "000123" here equals
        ''' supplier 123 only after parsing.
        ''' </summary>
        Private codice_fornitoreField As String

        Private cODICE_ARTICOLO_FORNITOREField As String

        Private descrizioneField As String

        Private dESCRIZIONE_RIDOTTA_POSField As String

        Private marchioField As Object

        ''' <summary>
        ''' Text, unlike the Byte ALIQUOTA in the IVA table, so a value with decimals still loads.
        ''' </summary>
        Private aliquota_ivaField As String

        ''' <summary>
        ''' UShort. A missing element gives 0, and an empty or non-numeric one makes the whole
        ''' deserialization throw.
        ''' </summary>
        Private codice_ivaField As UShort

        Private unita_misuraField As String

        ''' <summary>
        ''' Quantities are text here. A parse is needed before arithmetic, and an empty element
        ''' gives an empty string rather than 0.
        ''' </summary>
        Private quantita_per_colloField As String

        Private pezzi_kgField As Object

        ''' <summary>
        ''' peso_netto is text while peso_lordo is Object. The two therefore need different handling
        ''' before they can be compared.
        ''' </summary>
        Private peso_nettoField As String

        Private peso_lordoField As Object

        Private capacitaField As Object

        ''' <summary>
        ''' colli_x_strato and colli_x_pallet are text, so an entry such as "10" must be parsed
        ''' before it is used in a count.
        ''' </summary>
        Private colli_x_stratoField As String

        Private colli_x_palletField As String

        ''' <summary>
        ''' Text, loaded unchanged.
        ''' </summary>
        Private tIPO_VENDITAField As String

        Private quantita_x_tipoField As Object

        Private codice_equivalenza_prezzoField As String

        Private fLAG_ARTICOLO_PREMIOField As Object

        Private fACEINGField As Object

        ''' <summary>
        ''' The BILANCIA fields mix Object and String types. SPEDISCI_A_BILANCIA and TARA_BILANCIA
        ''' are text, while the others are unconverted Object content.
        ''' </summary>
        Private rEPARTO_BILANCIAField As Object

        Private pLU_BILANCIAField As Object

        Private eAN_ETICHETTA_BILANCIAField As Object

        Private sPEDISCI_A_BILANCIAField As String

        Private tARA_BILANCIAField As String

        Private gIORNI_DI_CONSERVAZIONEField As Object

        Private sFRIDO_IN_PERCENTUALEField As Object

        Private fLAG_ESPOSITOREField As String

        ''' <summary>
        ''' stato_attuale and stato_precedente are text. Nothing here compares them or restricts
        ''' their values.
        ''' </summary>
        Private stato_attualeField As String

        Private stato_precedenteField As String

        ''' <summary>
        ''' Object, so it must be type-checked before use.
        ''' </summary>
        Private tipo_frontalinoField As Object

        Private frontalini_da_stampareField As Object

        '''<remarks/>
        Public Property codice_alternativo() As String
            Get
                Return Me.codice_alternativoField
            End Get
            Set
                Me.codice_alternativoField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property codice_fornitore() As String
            Get
                Return Me.codice_fornitoreField
            End Get
            Set
                Me.codice_fornitoreField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property CODICE_ARTICOLO_FORNITORE() As String
            Get
                Return Me.cODICE_ARTICOLO_FORNITOREField
            End Get
            Set
                Me.cODICE_ARTICOLO_FORNITOREField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property descrizione() As String
            Get
                Return Me.descrizioneField
            End Get
            Set
                Me.descrizioneField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DESCRIZIONE_RIDOTTA_POS() As String
            Get
                Return Me.dESCRIZIONE_RIDOTTA_POSField
            End Get
            Set
                Me.dESCRIZIONE_RIDOTTA_POSField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property marchio() As Object
            Get
                Return Me.marchioField
            End Get
            Set
                Me.marchioField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property aliquota_iva() As String
            Get
                Return Me.aliquota_ivaField
            End Get
            Set
                Me.aliquota_ivaField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property codice_iva() As UShort
            Get
                Return Me.codice_ivaField
            End Get
            Set
                Me.codice_ivaField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property unita_misura() As String
            Get
                Return Me.unita_misuraField
            End Get
            Set
                Me.unita_misuraField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property quantita_per_collo() As String
            Get
                Return Me.quantita_per_colloField
            End Get
            Set
                Me.quantita_per_colloField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property pezzi_kg() As Object
            Get
                Return Me.pezzi_kgField
            End Get
            Set
                Me.pezzi_kgField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property peso_netto() As String
            Get
                Return Me.peso_nettoField
            End Get
            Set
                Me.peso_nettoField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property peso_lordo() As Object
            Get
                Return Me.peso_lordoField
            End Get
            Set
                Me.peso_lordoField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property capacita() As Object
            Get
                Return Me.capacitaField
            End Get
            Set
                Me.capacitaField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property colli_x_strato() As String
            Get
                Return Me.colli_x_stratoField
            End Get
            Set
                Me.colli_x_stratoField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property colli_x_pallet() As String
            Get
                Return Me.colli_x_palletField
            End Get
            Set
                Me.colli_x_palletField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property TIPO_VENDITA() As String
            Get
                Return Me.tIPO_VENDITAField
            End Get
            Set
                Me.tIPO_VENDITAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property quantita_x_tipo() As Object
            Get
                Return Me.quantita_x_tipoField
            End Get
            Set
                Me.quantita_x_tipoField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property codice_equivalenza_prezzo() As String
            Get
                Return Me.codice_equivalenza_prezzoField
            End Get
            Set
                Me.codice_equivalenza_prezzoField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property FLAG_ARTICOLO_PREMIO() As Object
            Get
                Return Me.fLAG_ARTICOLO_PREMIOField
            End Get
            Set
                Me.fLAG_ARTICOLO_PREMIOField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property FACEING() As Object
            Get
                Return Me.fACEINGField
            End Get
            Set
                Me.fACEINGField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property REPARTO_BILANCIA() As Object
            Get
                Return Me.rEPARTO_BILANCIAField
            End Get
            Set
                Me.rEPARTO_BILANCIAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property PLU_BILANCIA() As Object
            Get
                Return Me.pLU_BILANCIAField
            End Get
            Set
                Me.pLU_BILANCIAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property EAN_ETICHETTA_BILANCIA() As Object
            Get
                Return Me.eAN_ETICHETTA_BILANCIAField
            End Get
            Set
                Me.eAN_ETICHETTA_BILANCIAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property SPEDISCI_A_BILANCIA() As String
            Get
                Return Me.sPEDISCI_A_BILANCIAField
            End Get
            Set
                Me.sPEDISCI_A_BILANCIAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property TARA_BILANCIA() As String
            Get
                Return Me.tARA_BILANCIAField
            End Get
            Set
                Me.tARA_BILANCIAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property GIORNI_DI_CONSERVAZIONE() As Object
            Get
                Return Me.gIORNI_DI_CONSERVAZIONEField
            End Get
            Set
                Me.gIORNI_DI_CONSERVAZIONEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property SFRIDO_IN_PERCENTUALE() As Object
            Get
                Return Me.sFRIDO_IN_PERCENTUALEField
            End Get
            Set
                Me.sFRIDO_IN_PERCENTUALEField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property FLAG_ESPOSITORE() As String
            Get
                Return Me.fLAG_ESPOSITOREField
            End Get
            Set
                Me.fLAG_ESPOSITOREField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property stato_attuale() As String
            Get
                Return Me.stato_attualeField
            End Get
            Set
                Me.stato_attualeField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property stato_precedente() As String
            Get
                Return Me.stato_precedenteField
            End Get
            Set
                Me.stato_precedenteField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property tipo_frontalino() As Object
            Get
                Return Me.tipo_frontalinoField
            End Get
            Set
                Me.tipo_frontalinoField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property frontalini_da_stampare() As Object
            Get
                Return Me.frontalini_da_stampareField
            End Get
            Set
                Me.frontalini_da_stampareField = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Classification codes of one item. Each one corresponds by name to a top-level table, but the
    ''' types differ: reparto is text against Byte codes, and famiglia is text against UShort codes.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIARTICOLODATI_COMMERCIALIRIFERIMENTI_STATISTICI

        ''' <summary>
        ''' Object, so it is not converted to text.
        ''' </summary>
        Private settoreField As Object

        Private repartoField As String

        ''' <summary>
        ''' Integer, the same type as REPARTI_CASSE codes. A missing element gives 0, which cannot
        ''' be told apart from a real code 0.
        ''' </summary>
        Private reparto_casseField As Integer

        ''' <summary>
        ''' famiglia and sottofamiglia are text, while the FAMIGLIE and SOTTOFAMIGLIE tables use
        ''' UShort and UInteger codes. "0012" matches code 12 only after parsing.
        ''' </summary>
        Private famigliaField As String

        Private sottofamigliaField As String

        ''' <summary>
        ''' Text, the same type as CATEGORIE_MERCEOLOGICHE codes, so it compares directly.
        ''' </summary>
        Private cATEGORIA_MERCEOLOGICAField As String

        ''' <summary>
        ''' ECR_LIVELLO_1 to ECR_LIVELLO_4 are text, like the four ECR tables, so lookups are exact
        ''' string comparisons.
        ''' </summary>
        Private eCR_LIVELLO_1Field As String

        Private eCR_LIVELLO_2Field As String

        Private eCR_LIVELLO_3Field As String

        Private eCR_LIVELLO_4Field As String

        '''<remarks/>
        Public Property settore() As Object
            Get
                Return Me.settoreField
            End Get
            Set
                Me.settoreField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property reparto() As String
            Get
                Return Me.repartoField
            End Get
            Set
                Me.repartoField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property reparto_casse() As Integer
            Get
                Return Me.reparto_casseField
            End Get
            Set
                Me.reparto_casseField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property famiglia() As String
            Get
                Return Me.famigliaField
            End Get
            Set
                Me.famigliaField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property sottofamiglia() As String
            Get
                Return Me.sottofamigliaField
            End Get
            Set
                Me.sottofamigliaField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property CATEGORIA_MERCEOLOGICA() As String
            Get
                Return Me.cATEGORIA_MERCEOLOGICAField
            End Get
            Set
                Me.cATEGORIA_MERCEOLOGICAField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property ECR_LIVELLO_1() As String
            Get
                Return Me.eCR_LIVELLO_1Field
            End Get
            Set
                Me.eCR_LIVELLO_1Field = Value
            End Set
        End Property

        '''<remarks/>
        Public Property ECR_LIVELLO_2() As String
            Get
                Return Me.eCR_LIVELLO_2Field
            End Get
            Set
                Me.eCR_LIVELLO_2Field = Value
            End Set
        End Property

        '''<remarks/>
        Public Property ECR_LIVELLO_3() As String
            Get
                Return Me.eCR_LIVELLO_3Field
            End Get
            Set
                Me.eCR_LIVELLO_3Field = Value
            End Set
        End Property

        '''<remarks/>
        Public Property ECR_LIVELLO_4() As String
            Get
                Return Me.eCR_LIVELLO_4Field
            End Get
            Set
                Me.eCR_LIVELLO_4Field = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' One EAN entry in LISTA_EAN. Only codice_ean is typed, as text; the other members are
    ''' unconverted Object content.
    ''' </summary>
    <System.SerializableAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DATICEDIDATIARTICOLODATI_COMMERCIALIEAN

        ''' <summary>
        ''' Text, so a code beginning with zeros keeps them, which a numeric type would drop. Digit
        ''' count and check digit are not checked here.
        ''' </summary>
        Private codice_eanField As String

        ''' <summary>
        ''' Object, so its content must be type-checked before it can be read as a flag.
        ''' </summary>
        Private fLAG_CORPO_PESOField As Object

        Private descrizione_scontrinoField As Object

        Private confezioneField As Object

        ''' <summary>
        ''' Object rather than a date or a string, so no date parsing happens at load.
        ''' </summary>
        Private dATA_INSERIMENTOField As Object

        ''' <summary>
        ''' Object, so its content must be converted by the caller before it can be used as a
        ''' number.
        ''' </summary>
        Private mOLTIPLICATORE_CONFEZIONEField As Object

        '''<remarks/>
        Public Property codice_ean() As String
            Get
                Return Me.codice_eanField
            End Get
            Set
                Me.codice_eanField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property FLAG_CORPO_PESO() As Object
            Get
                Return Me.fLAG_CORPO_PESOField
            End Get
            Set
                Me.fLAG_CORPO_PESOField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property descrizione_scontrino() As Object
            Get
                Return Me.descrizione_scontrinoField
            End Get
            Set
                Me.descrizione_scontrinoField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property confezione() As Object
            Get
                Return Me.confezioneField
            End Get
            Set
                Me.confezioneField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property DATA_INSERIMENTO() As Object
            Get
                Return Me.dATA_INSERIMENTOField
            End Get
            Set
                Me.dATA_INSERIMENTOField = Value
            End Set
        End Property

        '''<remarks/>
        Public Property MOLTIPLICATORE_CONFEZIONE() As Object
            Get
                Return Me.mOLTIPLICATORE_CONFEZIONEField
            End Get
            Set
                Me.mOLTIPLICATORE_CONFEZIONEField = Value
            End Set
        End Property

    End Class

End Class
