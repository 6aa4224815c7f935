' Holds an address record with conversions to and from the four Schema_Fleisch_2017 address
' classes, a string encryptor, and the enums that XmlSerializer uses for country, cut, species,
' image and language values. The address class keeps the country as plain text. Each From method
' turns the source's country enum into its member name, and each To method parses that name back
' into the target enum, so the text must match a member name exactly. Encrypt and Decrypt derive
' their key and IV the same way and must stay in step. The enums carry no logic: their member
' names, or the text in their XmlEnum attributes, are what appears in the XML.
Imports System.Security.Cryptography
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports System.IO
Imports System.Xml.Serialization
Imports System.CodeDom.Compiler

Public Class addressElementTypeRequired
    ''' <summary>
    ''' Backing field for PosType; 0 counts as unset, and a read replaces it with 1.
    ''' </summary>
    Private _postype As Integer

    ''' <summary>
    ''' Holds the member name of one of the schema country enums, for example "DE". The To methods
    ''' parse it back, so a misspelt or lower-case value fails there rather than when it is
    ''' assigned.
    ''' </summary>
    Public Property CountryRequired As String
    Public Property CityRequired As String
    Public Property Zip As String
    Public Property State As String
    ''' <summary>
    ''' XmlIgnore keeps PosType out of the XML, so a serialize and deserialize round trip loses it
    ''' and the value reads as 1 afterwards.
    ''' </summary>
    <XmlIgnore>
    Public Property PosType As Integer
        Get
            ' Lazy default: a new object, or one set to 0, reads as 1 and stores that 1, so
            ' setting 0 and then reading returns 1.
            If _postype = 0 Then _postype = 1
            Return _postype
        End Get
        Set(ByVal value As Integer)
            _postype = value
        End Set
    End Property

    Public Shared Function FromOrtederAufzucht(ByVal item As addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung) As addressElementTypeRequired
        Dim retVal As New addressElementTypeRequired
        retVal.CityRequired = item.CityRequired
        retVal.CountryRequired = item.CountryRequired.ToString
        retVal.State = item.State
        retVal.Zip = item.Zip
        Return retVal
    End Function
    Public Function ToOrtederAufzucht() As addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung
        Dim retVal As New addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung
        retVal.CityRequired = Me.CityRequired
        retVal.CountryRequired = System.Enum.Parse(GetType(addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtungCountryRequired), Me.CountryRequired)
        retVal.State = Me.State
        retVal.Zip = Me.Zip
        Return retVal
    End Function


    ''' <summary>
    ''' Copies only City, Country, State and Zip; PosType of the result keeps its default and reads
    ''' as 1.
    ''' </summary>
    Public Shared Function FromOrtederVerarbeitung(ByVal item As addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitung) As addressElementTypeRequired
        Dim retVal As New addressElementTypeRequired
        retVal.CityRequired = item.CityRequired
        ' ToString yields the member name, so the bracketed [IN] member becomes "IN". That is the
        ' same text Enum.Parse accepts in the matching To method.
        retVal.CountryRequired = item.CountryRequired.ToString
        retVal.State = item.State
        retVal.Zip = item.Zip
        Return retVal
    End Function
    Public Function ToOrtederVerarbeitung() As addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitung
        Dim retVal As New addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitung
        retVal.CityRequired = Me.CityRequired
        ' Enum.Parse is case-sensitive here. It throws ArgumentException for a name not in the
        ' enum and ArgumentNullException when CountryRequired is Nothing. A numeric string such as
        ' "15" is accepted and converted to that underlying value.
        retVal.CountryRequired = System.Enum.Parse(GetType(addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitungCountryRequired), Me.CountryRequired)
        retVal.State = Me.State
        retVal.Zip = Me.Zip
        Return retVal
    End Function


    ''' <summary>
    ''' Same field copy as the other From methods; the source's PosType-like data, if any, is not
    ''' read.
    ''' </summary>
    Public Shared Function FromOrtederZerlegung(ByVal item As addressElementTypeRequired_Schema_Fleisch_2017_OrtederZerlegung) As addressElementTypeRequired
        Dim retVal As New addressElementTypeRequired
        retVal.CityRequired = item.CityRequired
        retVal.CountryRequired = item.CountryRequired.ToString
        retVal.State = item.State
        retVal.Zip = item.Zip
        Return retVal
    End Function
    Public Function ToOrtederZerlegung() As addressElementTypeRequired_Schema_Fleisch_2017_OrtederZerlegung
        Dim retVal As New addressElementTypeRequired_Schema_Fleisch_2017_OrtederZerlegung
        retVal.CityRequired = Me.CityRequired
        ' Parses against the Zerlegung country enum, whose members match the Schlachtung and
        ' Verarbeitung required-country enums, so a name taken from any of those three parses
        ' here.
        retVal.CountryRequired = System.Enum.Parse(GetType(addressElementTypeRequired_Schema_Fleisch_2017_OrtederZerlegungCountryRequired), Me.CountryRequired)
        retVal.State = Me.State
        retVal.Zip = Me.Zip
        Return retVal
    End Function


    Public Shared Function FromOrtederSchlachtung(ByVal item As addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung) As addressElementTypeRequired
        Dim retVal As New addressElementTypeRequired
        retVal.CityRequired = item.CityRequired
        retVal.CountryRequired = item.CountryRequired.ToString
        retVal.State = item.State
        retVal.Zip = item.Zip
        Return retVal
    End Function
    ''' <summary>
    ''' Builds a new target object on each call, so changing the result does not change this
    ''' instance.
    ''' </summary>
    Public Function ToOrtederSchlachtung() As addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung
        Dim retVal As New addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung
        retVal.CityRequired = Me.CityRequired
        retVal.CountryRequired = System.Enum.Parse(GetType(addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtungCountryRequired), Me.CountryRequired)
        retVal.State = Me.State
        retVal.Zip = Me.Zip
        Return retVal
    End Function
End Class

''' <summary>
''' Wraps AES for strings. The text becomes UTF-16 bytes and is encrypted with the defaults of
''' Aes.Create (CBC mode, PKCS7 padding); the output is Base64.
''' </summary>
Public Class Encryptor
    Public Shared Function Encrypt(clearText As String) As String
        Dim EncryptionKey As String = "ENCRYPTION_KEY_PLACEHOLDER"
        Dim clearBytes As Byte() = Encoding.Unicode.GetBytes(clearText)
        Using encryptor As Aes = Aes.Create()
            ' Key and IV both come from one PBKDF2 instance with a fixed passphrase and salt, so
            ' every run derives the same pair and text written by Encrypt can be read by Decrypt
            ' later.
            Dim pdb As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(EncryptionKey, Encoding.ASCII.GetBytes("SALT_PLACEHOLDER"))
            ' Successive GetBytes calls continue the derived byte stream: the first 32 bytes form
            ' the 256-bit key and the next 16 form the IV. Reordering or resizing these calls
            ' without doing the same in Decrypt makes existing ciphertext unreadable.
            encryptor.Key = pdb.GetBytes(32)
            encryptor.IV = pdb.GetBytes(16)
            Using ms As MemoryStream = New MemoryStream()
                Using cs As CryptoStream = New CryptoStream(ms, encryptor.CreateEncryptor(), CryptoStreamMode.Write)
                    cs.Write(clearBytes, 0, clearBytes.Length)
                    ' Closing the CryptoStream writes the final padded block into ms; reading ms
                    ' before this point would drop the last block.
                    cs.Close()
                End Using
                ' Worked size: "abc" is 6 UTF-16 bytes, padded to one 16-byte block, which gives a
                ' 24-character Base64 string. Eight characters are exactly 16 bytes and gain a
                ' full padding block, giving 32 bytes and 44 characters.
                clearText = Convert.ToBase64String(ms.ToArray())
            End Using
        End Using
        Return clearText
    End Function

    Public Shared Function Decrypt(cipherText As String) As String
        Dim EncryptionKey As String = "ENCRYPTION_KEY_PLACEHOLDER"
        ' Throws FormatException when the input is not valid Base64, before any decryption starts.
        Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)
        Using encryptor As Aes = Aes.Create()
            Dim pdb As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(EncryptionKey, Encoding.ASCII.GetBytes("SALT_PLACEHOLDER"))
            encryptor.Key = pdb.GetBytes(32)
            encryptor.IV = pdb.GetBytes(16)
            Using ms As MemoryStream = New MemoryStream()
                ' Decryption also runs in write mode: cipher bytes are written in and the plain
                ' bytes collect in ms.
                Using cs As CryptoStream = New CryptoStream(ms, encryptor.CreateDecryptor(), CryptoStreamMode.Write)
                    cs.Write(cipherBytes, 0, cipherBytes.Length)
                    ' Close checks and strips the padding; wrong key material or damaged input
                    ' normally surfaces here as a CryptographicException.
                    cs.Close()
                End Using
                ' Must use the same UTF-16 encoding as Encrypt; decoding with any other encoding
                ' returns garbled text.
                cipherText = Encoding.Unicode.GetString(ms.ToArray())
            End Using
        End Using
        Return cipherText
    End Function
End Class

''' <summary>
''' Members have implicit values 0 to 4 in declaration order, so Schlachtung is 0 and Aufzucht is 4.
''' Reordering them changes the meaning of any stored numeric value.
''' </summary>
Public Enum AddressElementEnum
    Schlachtung
    Zerlegung
    Vorverarbeitung
    Verarbeitung
    Aufzucht
End Enum

''' <summary>
''' XmlEnum maps each member to a digit in the XML while the underlying value stays zero-based. For
''' example, Item3 has the value 2 but is written as "3".
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")>
<System.SerializableAttribute()>
Public Enum DestinationCountryType
    <System.Xml.Serialization.XmlEnumAttribute("1")>
    Item1
    <System.Xml.Serialization.XmlEnumAttribute("2")>
    Item2
    <System.Xml.Serialization.XmlEnumAttribute("3")>
    Item3
    <System.Xml.Serialization.XmlEnumAttribute("4")>
    Item4
    <System.Xml.Serialization.XmlEnumAttribute("5")>
    Item5
    <System.Xml.Serialization.XmlEnumAttribute("6")>
    Item6
    <System.Xml.Serialization.XmlEnumAttribute("7")>
    Item7
    <System.Xml.Serialization.XmlEnumAttribute("8")>
    Item8
End Enum

''' <summary>
''' IN, IS and ME are bracketed because they are Visual Basic keywords; the brackets do not appear
''' in the XML text.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Enum Schema_Fleisch_2017AttributesAttribut_LandderAufzuchtValue
    AE
    AR
    AT
    AU
    BE
    BG
    BR
    CA
    CH
    CL
    CN
    CO
    CY
    CZ
    DE
    DK
    EC
    EE
    EG
    ES
    FI
    FO
    FR
    GB
    GR
    HR
    HU
    IE
    IL
    [IN]
    IO
    [IS]
    IT
    JP
    KE
    KEINE
    KP
    KR
    LI
    LT
    LU
    LV
    MA
    [ME]
    MK
    MT
    NA
    NI
    NL
    NO
    NP
    NZ
    PE
    PK
    PL
    PT
    PY
    RO
    RS
    SC
    SE
    SG
    SI
    SK
    TH
    TN
    TR
    UA
    US
    UY
    VE
    VK
    VN
    WA
    ZA
End Enum

''' <summary>
''' Codes are not in numeric order. Underlying values follow declaration order, so TS607 is 0 and
''' TS388 is 1, and inserting a member shifts every value after it.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Enum Schema_Fleisch_2017AttributesAttribut_Teilstück_2016Value
    TS607
    TS388
    TS500
    TS608
    TS710
    TS711
    TS712
    TS609
    TS610
    TS611
    TS612
    TS613
    TS614
    TS615
    TS616
    TS617
    TS278
    TS620
    TS621
    TS397
    TA511
    TA512
    TA513
    TA514
    TS291
    TS292
    TS293
    TS294
    TS295
    TS296
    TS297
    TS298
    TS299
    TS300
    TS301
    TS302
    TS337
    TS338
    TS339
    TS340
    TS346
    TS347
    TS348
    TS350
    TS349
    TS351
    TS352
    TS353
    TS354
    TS355
    TS356
    TS357
    TS358
    TS359
    TS360
    TS363
    TS362
    TS361
    TS364
    TS365
    TS366
    TS367
    TS368
    TS369
    TS370
    TS371
    TS372
    TS373
    TS374
    TS375
    TS341
    TS342
    TS343
    TS344
    TS345
    TS376
    TS377
    TS378
    TS379
    TS380
    TS381
    TS383
    TS382
    TS384
    TS399
    TS385
    TS390
    TS391
    TS386
    TS999
    TS392
    TS394
    TS395
    TS387
    TS398
    TS401
    TS400
    TS415
    TS402
    TS403
    TS404
    TS405
    TS406
    TS407
    TS455
    TS396
    TS408
    TS409
    TS412
    TS413
    TS411
    TS414
    TS410
    TS499
    TS601
    TS602
    TS603
    TS604
    TS605
    TS606
    TA525
    TA515
    TS303
    TS304
    TS305
    TS306
    TS307
    TS308
    TS309
    TS310
    TS311
    TS312
    TS313
    TS314
    TS315
    TS316
    TS317
    TS318
    TS319
    TS320
    TS321
    TS322
    TS324
    TS325
    TS326
    TS327
    TS328
    TS329
    TS330
    TS331
    TS332
    TS333
    TS323
    TS334
    TS335
    TS336
    TA516
    TA517
    TA518
    TA519
    TA520
    TA521
    TA522
    TA523
    TA524
    TS254
    TS255
    TS256
    TS257
    TS258
    TS259
    TS273
    TS260
    TS261
    TS262
    TS263
    TS264
    TS265
    TS266
    TS267
    TS268
    TS269
    TS270
    TS271
    TS272
    TS041
    TS274
    TS275
    TS276
    TS277
    ''' <summary>
    ''' TS278 is already declared earlier in this enum, so this member has a different name, and its
    ''' XmlEnum attribute gives it the XML text TS278 as well.
    ''' </summary>
    <System.Xml.Serialization.XmlEnumAttribute("TS278")>  _
    TS2781
    TS280
    TS282
    TS281
    TS283
    TS284
    TS285
    TS286
    TS287
    TS288
    TS289
    TS290
    TS279
    TS001
    TS002
    TS003
    TS004
    TS005
    TS006
    TS007
    TS008
    TS009
    TS010
    TS011
    TS012
    TS013
    TS014
    TS015
    TS016
    TS017
    TS018
    TS019
    TS020
    TS021
    TS022
    TS023
    TS024
    TS025
    TS026
    TS027
    TS028
    TS029
    TS030
    TS031
    TS032
    TS033
    TS034
    TS035
    TS036
    TS037
    TS038
    TS039
    TS040
    TS042
    TS043
    TS044
    TS045
    TS046
    TS047
    TS048
    TS049
    TS050
    TS051
    TS052
    TS053
    TS054
    TS055
    TS056
    TS057
    TS058
    TS059
    TS060
    TS061
    TS062
    TS063
    TS064
    TS065
    TS066
    TS067
    TS068
    TS069
    TS070
    TS071
    TS072
    TS073
    TS074
    TS075
    TS076
    TS077
    TS078
    TS079
    TS080
    TS081
    TS082
    TS083
    TS084
    TS085
    TS086
    TS087
    TS088
    TS089
    TS090
    TS091
    TS092
    TS093
    TS094
    TS095
    TS096
    TS097
    TS098
    TS099
    TS100
    TS101
    TS102
    TS103
    TS104
    TS105
    TS106
    TS107
    TS108
    TS109
    TS110
    TS111
    TS112
    TS113
    TS114
    TS115
    TS116
    TS117
    TS118
    TS119
    TS120
    TS121
    TS122
    TS123
    TS124
    TS125
    TS126
    TS127
    TS128
    TS129
    TS130
    TS131
    TS132
    TS133
    TS134
    TS135
    TS136
    TS137
    TS138
    TS139
    TS140
    TS141
    TS142
    TS143
    TS144
    TS145
    TS146
    TS147
    TS148
    TS149
    TS150
    TS151
    TS152
    TS153
    TS154
    TS155
    TS156
    TS157
    TS158
    TS159
    TS160
    TS161
    TS162
    TS163
    TS164
    TS165
    TS166
    TS167
    TS168
    TS169
    TS170
    TS171
    TS172
    TS173
    TA501
    TA502
    TA503
    TA504
    TA505
    TA506
    TA507
    TA508
    TA509
    TA510
    TS174
    TS175
    TS176
    TS177
    TS178
    TS179
    TS180
    TS181
    TS182
    TS183
    TS184
    TS185
    TS186
    TS187
    TS188
    TS189
    TS190
    TS191
    TS192
    TS193
    TS194
    TS195
    TS196
    TS197
    TS198
    TS199
    TS200
    TS201
    TS202
    TS203
    TS204
    TS205
    TS206
    TS207
    TS208
    TS209
    TS210
    TS211
    TS212
    TS213
    TS214
    TS215
    TS216
    TS217
    TS218
    TS219
    TS220
    TS221
    TS222
    TS223
    TS224
    TS225
    TS226
    TS227
    TS228
    TS229
    TS230
    TS231
    TS232
    TS233
    TS234
    TS235
    TS236
    TS237
    TS238
    TS239
    TS240
    TS241
    TS242
    TS243
    TS244
    TS245
    TS246
    TS247
    TS249
    TS253
    TS252
    TS248
    TS250
    TS251
End Enum

''' <summary>
''' Species codes TA001 to TA026 with underlying values 0 to 25.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Enum Schema_Fleisch_2017AttributesAttribut_TierartValue
    TA001
    TA002
    TA003
    TA004
    TA005
    TA006
    TA007
    TA008
    TA009
    TA010
    TA011
    TA012
    TA013
    TA014
    TA015
    TA016
    TA017
    TA018
    TA019
    TA020
    TA021
    TA022
    TA023
    TA024
    TA025
    TA026
End Enum

''' <summary>
''' Its TA001 to TA010 members are unrelated to those of the species enum, and the two do not
''' convert by value: TA001 is 10 here but 0 there.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Enum Schema_Fleisch_2017AttributesAttribut_Tierbild_2016Value
    TR001
    TR002
    TR003
    TR004
    TR005
    TR006
    TR007
    TR008
    TR009
    TR010
    TA001
    TA002
    TA003
    TA004
    TA005
    TA006
    TA007
    TA008
    TA009
    TA010
    TR014
    TR015
    TR016
    TR017
    TR018
    TR019
    TR020
    TR021
    TR022
    TR023
    TR024
    TR011
    TR012
    TR013
    TR025
End Enum

''' <summary>
''' Has no XML attributes, so XmlSerializer writes the member names as they stand, for example "De"
''' rather than "de".
''' </summary>
Public Enum StringTypeTag
    De
    En
    Es
    Fr
    Nl
    Da
    Pl
    Pt
End Enum

''' <summary>
''' Target enum of the Schlachtung To method; its member names are the values CountryRequired may
''' hold for that conversion.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Enum addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtungCountryRequired
    AE
    AR
    AT
    AU
    BA
    BE
    BG
    BR
    CA
    CH
    CL
    CN
    CO
    CY
    CZ
    DE
    DK
    EC
    EE
    EG
    ES
    FI
    FO
    FR
    GB
    GR
    HR
    HU
    IE
    IL
    [IN]
    IO
    [IS]
    IT
    JP
    KE
    KEINE
    KP
    KR
    LI
    LT
    LU
    LV
    MA
    [ME]
    MK
    MT
    NA
    NL
    NO
    NP
    NZ
    PE
    PK
    PL
    PT
    PY
    RO
    RS
    SE
    SG
    SI
    SK
    TH
    TN
    TR
    UA
    US
    UY
    VE
    VN
    ZA
End Enum

''' <summary>
''' Target enum of ToOrtederVerarbeitung, with the same member list as the Schlachtung and Zerlegung
''' required-country enums.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Enum addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitungCountryRequired
    AE
    AR
    AT
    AU
    BA
    BE
    BG
    BR
    CA
    CH
    CL
    CN
    CO
    CY
    CZ
    DE
    DK
    EC
    EE
    EG
    ES
    FI
    FO
    FR
    GB
    GR
    HR
    HU
    IE
    IL
    [IN]
    IO
    [IS]
    IT
    JP
    KE
    KEINE
    KP
    KR
    LI
    LT
    LU
    LV
    MA
    [ME]
    MK
    MT
    NA
    NL
    NO
    NP
    NZ
    PE
    PK
    PL
    PT
    PY
    RO
    RS
    SE
    SG
    SI
    SK
    TH
    TN
    TR
    UA
    US
    UY
    VE
    VN
    ZA
End Enum

''' <summary>
''' Target enum of ToOrtederZerlegung; because its members match the other two, names produced by
''' any required-country From method parse here.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Enum addressElementTypeRequired_Schema_Fleisch_2017_OrtederZerlegungCountryRequired
    AE
    AR
    AT
    AU
    BA
    BE
    BG
    BR
    CA
    CH
    CL
    CN
    CO
    CY
    CZ
    DE
    DK
    EC
    EE
    EG
    ES
    FI
    FO
    FR
    GB
    GR
    HR
    HU
    IE
    IL
    [IN]
    IO
    [IS]
    IT
    JP
    KE
    KEINE
    KP
    KR
    LI
    LT
    LU
    LV
    MA
    [ME]
    MK
    MT
    NA
    NL
    NO
    NP
    NZ
    PE
    PK
    PL
    PT
    PY
    RO
    RS
    SE
    SG
    SI
    SK
    TH
    TN
    TR
    UA
    US
    UY
    VE
    VN
    ZA
End Enum

''' <summary>
''' Same country list as the required-country enums plus one extra member at the end, so its
''' underlying values up to ZA line up with theirs.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Enum addressElementType_Schema_Fleisch_2017_OrtederAufzuchtCountry
    AE
    AR
    AT
    AU
    BA
    BE
    BG
    BR
    CA
    CH
    CL
    CN
    CO
    CY
    CZ
    DE
    DK
    EC
    EE
    EG
    ES
    FI
    FO
    FR
    GB
    GR
    HR
    HU
    IE
    IL
    [IN]
    IO
    [IS]
    IT
    JP
    KE
    KEINE
    KP
    KR
    LI
    LT
    LU
    LV
    MA
    [ME]
    MK
    MT
    NA
    NL
    NO
    NP
    NZ
    PE
    PK
    PL
    PT
    PY
    RO
    RS
    SE
    SG
    SI
    SK
    TH
    TN
    TR
    UA
    US
    UY
    VE
    VN
    ZA
    ''' <summary>
    ''' Item is the member whose XML text is the empty string in its attribute. XmlSerializer reads
    ''' that text as Item and writes Item back as that text.
    ''' </summary>
    <System.Xml.Serialization.XmlEnumAttribute("")>  _
    Item
End Enum
