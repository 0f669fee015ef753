' Stand-in for the accounting program's COM API (CDNBase, CDNHeal, CDNRVAT): there is no COM
' here. The company data lives in one XML file, whose path the environment variable CDN_BAZA_XML
' gives (by default CDN_Baza.xml beside the program); what a session saves goes into that file.
Namespace CDNBase

    Public Module Dane
        Public Sciezka As String
        Public Dokument As XDocument

        ' Reads the data file. A missing one is made with one company, holding the contractor
        ' !NIEOKREŚLONY! and the payment form "przelew", as a new company has them.
        Public Sub Otworz()
            Sciezka = If(Environment.GetEnvironmentVariable("CDN_BAZA_XML"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CDN_Baza.xml"))
            If File.Exists(Sciezka) Then
                Dokument = XDocument.Load(Sciezka)
                Return
            End If
            Dokument = New XDocument(<Baza><Firma Nazwa="Firma" Baza="CDN_Firma"/></Baza>)
            Dim pomSesja As New AdoSession(Dokument.Root.Element("Firma"))
            pomSesja.CreateObject("CDN.Kontrahenci").AddNew.Akronim = "!NIEOKREŚLONY!"
            pomSesja.CreateObject("CDN.FormyPlatnosci").AddNew.Nazwa = "przelew"
            pomSesja.Save()
        End Sub
    End Module

    ' The login into one company (by its database name) of the data file.
    Public Class Login
        Private ReadOnly Firma As XElement

        Public Sub New(baza As String)
            Firma = Dokument.Root.Elements("Firma").First(Function(pomFirma) pomFirma.@Baza = baza)
        End Sub

        Public Function CreateSession() As AdoSession
            Return New AdoSession(Firma)
        End Function
    End Class

    ' What a session adds or reads goes into the file only when the session is saved.
    Public Class AdoSession
        Friend ReadOnly Firma As XElement
        Private ReadOnly Obiekty As New List(Of Obiekt)

        Friend Sub New(firma As XElement)
            Me.Firma = firma
        End Sub

        Public Function CreateObject(nazwa As String) As Object
            Dim pomTypy As New Dictionary(Of String, Type) From {
                {"CDN.Kontrahenci", GetType(CDNHeal.Kontrahent)},
                {"CDN.RejestryVat", GetType(CDNRVAT.VATClass)},
                {"CDN.FormyPlatnosci", GetType(CDNHeal.FormaPlatnosci)}}
            Return New Kolekcja(Me, pomTypy(nazwa))
        End Function

        Friend Function Sledz(pomObiekt As Obiekt) As Obiekt
            pomObiekt.Sesja = Me
            Obiekty.Add(pomObiekt)
            Return pomObiekt
        End Function

        Public Sub Save()
            For Each pomObiekt In Obiekty
                Dim pomElement = Obiekt.Do_XML(pomObiekt)
                If pomObiekt.Element Is Nothing Then Firma.Add(pomElement) Else pomObiekt.Element.ReplaceWith(pomElement)
                pomObiekt.Element = pomElement
            Next
            Dokument.Save(Sciezka)
        End Sub
    End Class

    ' What CreateObject gives: the objects of one kind that the company holds.
    Public Class Kolekcja
        Private ReadOnly Sesja As AdoSession
        Private ReadOnly Typ As Type

        Friend Sub New(sesja As AdoSession, typ As Type)
            Me.Sesja = sesja
            Me.Typ = typ
        End Sub

        Public Function AddNew() As Object
            Return Sesja.Sledz(Activator.CreateInstance(Typ))
        End Function

        ' Item("Knt_Kod='…'") gives the first stored object with that value (a quote in it comes
        ' doubled); it throws when there is none.
        Public Function Item(filtr As String) As Object
            Dim pomPola As New Dictionary(Of String, String) From {{"Knt_Kod", "Akronim"}, {"Knt_Nip", "NipE"}, {"FPl_Nazwa", "Nazwa"}}
            Dim pomFiltr = Regex.Match(filtr, "^(\w+)='(.*)'$")
            For Each pomElement In Sesja.Firma.Elements(Typ.Name)
                Dim pomObiekt = Obiekt.Z_XML(Typ, pomElement)
                If CallByName(pomObiekt, pomPola(pomFiltr.Groups(1).Value), CallType.Get) = pomFiltr.Groups(2).Value.Replace("''", "'") Then Return Sesja.Sledz(pomObiekt)
            Next
            Throw New ArgumentException("Nie znaleziono: " & filtr)
        End Function
    End Class

    ' A stored object: its public fields are its element in the company.
    Public MustInherit Class Obiekt
        Friend Sesja As AdoSession
        Friend Element As XElement

        Friend Shared Function Do_XML(pomObiekt As Obiekt) As XElement
            Dim pomDokument As New XDocument
            Using pomWriter = pomDokument.CreateWriter
                Call New XmlSerializer(pomObiekt.GetType).Serialize(pomWriter, pomObiekt, New XmlSerializerNamespaces({Xml.XmlQualifiedName.Empty}))
            End Using
            Return New XElement(pomDokument.Root)
        End Function

        Friend Shared Function Z_XML(typ As Type, element As XElement) As Obiekt
            Z_XML = New XmlSerializer(typ).Deserialize(element.CreateReader)
            Z_XML.Element = element
        End Function
    End Class

End Namespace

Namespace CDNHeal

    Public Class Kontrahent
        Inherits CDNBase.Obiekt
        Public Akronim As String = "", NipE As String = "", Nazwa1 As String = "", Nazwa2 As String = "", Nazwa3 As String = ""
        Public Finalny As Integer
        Public Adres As New Adres
        Public ReadOnly Property NumerNIP As New NumerNIP
    End Class

    Public Class Adres
        Public Ulica As String = "", KodPocztowyZKreska As String = "", Miasto As String = ""
    End Class

    Public Class NumerNIP
        ' 0 when the NIP fails the check: 10 digits, whose sum weighted 6 5 7 2 3 4 5 6 7 is,
        ' mod 11, the last digit.
        Public Function SprawdzNIP(prefiks As String, nip As String) As Integer
            If Not Regex.IsMatch(nip, "^[0-9]{10}$") Then Return 0
            Dim pomWagi = {6, 5, 7, 2, 3, 4, 5, 6, 7}
            Return If(Enumerable.Range(0, 9).Sum(Function(i) pomWagi(i) * Val(nip(i))) Mod 11 = Val(nip(9)), 1, 0)
        End Function
    End Class

    Public Class FormaPlatnosci
        Inherits CDNBase.Obiekt
        Public Nazwa As String = ""
    End Class

End Namespace

Namespace CDNRVAT

    ' A VAT entry; saved, it keeps its elements and its contractor as they were then.
    Public Class VATClass
        Inherits CDNBase.Obiekt
        Public Podmiot As CDNHeal.Kontrahent
        Public Dokument As String = "", Rejestr As String = ""
        Public Typ, Korekta As Integer
        Public DataZap, DataOpe, DataWys As Date
        Public FormaPlatnosci As CDNHeal.FormaPlatnosci
        Public Elementy As New VATElementy

        ' "" when no stored entry has the same document number, contractor and type, else
        ' those entries' document numbers.
        Public Function SprawdzDuplikatVATEx(tryb As Integer) As String
            Return String.Join(", ", From pomElement In Sesja.Firma.Elements("VATClass")
                                     Let pomVat = CType(Z_XML(GetType(VATClass), pomElement), VATClass)
                                     Where pomVat.Dokument = Dokument AndAlso pomVat.Podmiot.Akronim = Podmiot.Akronim AndAlso pomVat.Typ = Typ
                                     Select pomVat.Dokument)
        End Function
    End Class

    Public Class VATElementy
        Inherits List(Of VATElement)

        Public Function AddNew() As VATElement
            AddNew = New VATElement
            Add(AddNew)
        End Function
    End Class

    Public Class VATElement
        Public Flaga, Odliczenia, RodzajZakupu As Integer
        Public Stawka, Netto, VAT As Decimal
    End Class

End Namespace
