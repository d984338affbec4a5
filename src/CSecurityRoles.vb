''' <summary>
''' Lists the program's permission roles and gives them a database-backed collection. Each
''' permission is a numbered member of eRoleValue, and GetAllRoles turns every member except None
''' into a CSecurityRole with a Polish display name and description, building a fresh catalog on
''' each call. The overrides give CBaseDbCollection its table name, its inner name and a way to
''' build one role from an id, and that role is bound to this collection's database. GetSecurityRole
''' then finds a role in any such collection by comparing each entry's RoleValue with the requested
''' member.
''' </summary>
Public Class CSecurityRoles
    Inherits CBaseDbCollection

    ''' <summary>
    ''' Friend, so roles collections are only built inside this assembly, and the CDb goes straight
    ''' to the base class. GetAllRoles passes Nothing here, so its catalog has no database of its
    ''' own even though each role in it receives one.
    ''' </summary>
    Friend Sub New(ByVal lObjDb As CDb)
        MyBase.New(lObjDb)
    End Sub

#Region "RoleValueType"

    ''' <summary>
    ''' Members carry explicit numbers: None is -1 and the rest run from 0 to 106 with no gaps.
    ''' GetAllRoles adds one catalog entry per member in that same ascending order. A new permission
    ''' takes the next free number and needs its own Add in GetAllRoles. Without that Add,
    ''' GetSecurityRole on a catalog returns Nothing for the new member.
    ''' </summary>
    Public Enum eRoleValue
        ''' <summary>
        ''' None is the only member GetAllRoles leaves out, so a catalog lookup for it compares
        ''' against all 107 entries and returns Nothing.
        ''' </summary>
        None = -1
        ''' <summary>
        ''' Admin, 0, is the first entry GetAllRoles adds; its catalog text describes the system
        ''' administrator with the widest rights.
        ''' </summary>
        Admin = 0

        ''' <summary>
        ''' Values 1 to 15 hold the bookkeeping setup roles and the first menus. Each Mnu member
        ''' gets a catalog description about reaching a whole menu, while neighbours such as
        ''' PlanKont or Okresy cover a single function.
        ''' </summary>
        Slowniki = 1
        PlanKont = 2
        Kraje = 3
        Okresy = 4
        RejestryDokumentow = 5
        RejestryVat = 6
        DokumentyKsiegowe = 7
        MnuKartoteki = 8
        MnuCzynsze = 9
        MnuKsiegi = 10
        MnuRozliczenia = 11
        MnuRozrachunki = 12
        Ustawienia = 13
        Bo = 14
        RodzajeOdsetek = 15

        ''' <summary>
        ''' 16 to 19 are ledger views. KartotekaKonta, ObrotyISalda and the later RozrachunkiKs each
        ''' have an off-ledger twin with Poza in its name and a number of its own, so the two sides
        ''' are distinct roles.
        ''' </summary>
        KartotekaKonta = 16
        ObrotyISalda = 17
        Dziennik = 18
        DokumentyVat = 19

        ''' <summary>
        ''' 20 to 28 are setup dictionaries for VAT, units, premises and the property structure;
        ''' their catalog descriptions all speak of defining entries rather than working with
        ''' documents.
        ''' </summary>
        TypyVat = 20
        StawkiVat = 21
        JednostkiMiar = 22
        TypyLokali = 23
        Nieruchomosci = 24
        ZestawySkladnikow = 25
        Skladniki = 26
        Osiedla = 27
        Budynki = 28
        RozrachunkiKonta = 29
        RozrachunkiLokal = 30
        TypyNaliczen = 31
        TypyMiernikow = 32
        DokumentyCzynszowe = 33
        Teksty = 34
        RachunkiBankowe = 35
        TypyDokumentowPozaksiegowych = 36
        ''' <summary>
        ''' 37 opens the off-ledger block (MnuEwPoza, PlanKontPoza, DokumentyPozaksiegowe), which
        ''' matches MnuKsiegi, PlanKont and DokumentyKsiegowe (10, 2 and 7) but is numbered apart.
        ''' </summary>
        MnuEwPoza = 37
        PlanKontPoza = 38
        DokumentyPozaksiegowe = 39
        RozrachunkiKs = 40
        RozrachunkiPoza = 41
        Zasoby = 42
        ''' <summary>
        ''' Creating a backup (43) and restoring one (44) are separate members with separate catalog
        ''' entries.
        ''' </summary>
        TworzenieKopii = 43
        RestoreDatabase = 44
        KartotekaKontaPoza = 45
        ObrotyISaldaPoza = 46
        TypyRozliczen = 47
        Rozliczenia = 48
        RaportyKs = 49
        ''' <summary>
        ''' 50 to 52 follow the pattern used by several modules: a definition role, a menu role and
        ''' a documents role.
        ''' </summary>
        DefKasa = 50
        MnuKasa = 51
        DokumentyKasowe = 52
        MnuDzialTech = 53
        DzialTechDef = 54
        DzialTechUsterki = 55
        DzialTechZasoby = 56
        InternetMnu = 57
        InternetAkt = 58
        InternetCfg = 59
        Przelewy = 60
        ImportWyciagowBankowych = 61
        DokumentyZewnetrzne = 62
        MnuEwidencja = 63
        Search = 64
        WysylanieWiadomosciEMail = 65
        RozrachunkiKontKsWlascicieliLokali = 66
        MnuSprzedazMagazyn = 67
        SprzedazMagazynGrupyTowarow = 68
        SprzedazMagazynTowary = 69
        SprzedazMagazynMagazyny = 70
        SprzedazMagazynRodzajeDokumentowSprzedazy = 71
        SprzedazMagazynRodzajeDokumentowMagazynowych = 72
        DokumentyMagazynowe = 73
        DokumentySprzedazy = 74
        ''' <summary>
        ''' Approving warehouse documents (75) is its own member, apart from DokumentyMagazynowe
        ''' (73).
        ''' </summary>
        SprzedazMagazynZatwierdzanieDokumentowMagazynowych = 75
        SekretariatDefRejestrySpraw = 76
        SekretariatSprawy = 77
        MnuSekretariat = 78
        SekretariatDefRejestryUmow = 79
        SekretariatUmowy = 80
        DzialTechnicznyUmowy = 81
        WysylanieSMS = 82
        DzialCzlonkowski = 83
        FormularzeVat = 84
        JpkVat = 85
        Glosowania = 86
        InternetDokIkm = 87
        SposobyZaplaty = 88
        ''' <summary>
        ''' Jpk_1_0 (89) is separate from JpkVat (85); the catalog names it for the FA, KR, MAG and
        ''' WB files.
        ''' </summary>
        Jpk_1_0 = 89
        SprawozdaniaKRS = 90
        MojeSprawy = 91
        ''' <summary>
        ''' FiltrMojeSprawy (92) is separate from MojeSprawy (91); the catalog describes it as
        ''' filtering the cases assigned to the user.
        ''' </summary>
        FiltrMojeSprawy = 92
        ''' <summary>
        ''' The two members starting with Global (93 and 98) carry catalog descriptions about acting
        ''' on all registers at once.
        ''' </summary>
        GlobalImportDokKs = 93
        DefCechyZapisow = 94
        ObrotyCechZapisow = 95
        FormatyWbCsv = 96
        DzialTechSwiadectwaEnergetyczne = 97
        GlobalGlosyIkm = 98
        'Środki trwałe
        MnuSrodkiTrwale = 99
        ''' <summary>
        ''' The fixed-asset block is 99 to 101: a menu role, a definition role and a
        ''' documents-and-table role.
        ''' </summary>
        STDefiniowanie = 100
        STSrodkiTrwale = 101
        'KSeF
        KsefDef = 102
        ''' <summary>
        ''' KsefDef (102) and 103 to 106 split KSeF work into defining parameters, downloading,
        ''' sending, browsing and marking, each as a member of its own.
        ''' </summary>
        KsefRead = 103
        KsefWrite = 104
        KsefDokumentyKsef = 105
        KsefDokumentyOznaczanie = 106
    End Enum

#End Region

#Region "Fabryki"

    ''' <summary>
    ''' Builds the full role catalog: one new CSecurityRole for each eRoleValue member except None,
    ''' 107 in all, each bound to lDb and given a display name and description. Every call creates
    ''' new role objects, so two catalogs never share instances. Entries are added in ascending enum
    ''' order, 0 through 106.
    ''' </summary>
    Friend Shared Function GetAllRoles(ByVal lDb As CDb) As CSecurityRoles
        ' The collection itself gets no database; only the roles placed in it receive lDb.
        Dim lObjSecRoles As New CSecurityRoles(Nothing)

        ' Each Add passes the database, the enum member, a display name and a description, in that
        ' order. GetSecurityRole compares only the enum member; the two strings are plain text for
        ' people.
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Admin, "Administrator", "Administrator systemu . Maksymalne prawa."))

        ' Entries follow the enum's numeric order without skipping a value, so each member is
        ' added right after its numeric predecessor.
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Slowniki, "Słowniki kont słownikowych", "Określa dostęp do słowników kont słownikowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.PlanKont, "Plan kont", "Określa dostęp do planu kont."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Kraje, "Słownik krajów", "Określa dostęp do ."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Okresy, "Okresy księgowe", "Określa dostęp do otwierania i zamykania okresów księgowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.RejestryDokumentow, "Rejestry dokumentów", "Określa dostęp do definiowania rejestrów dokumentów księgowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.RejestryVat, "Rejestry vat", "Określa dostęp do definiowania rejestrów vat."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DokumentyKsiegowe, "Dokumenty księgowe", "Określa dostęp do dokumentów księgowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.MnuKartoteki, "Menu - Kartoteki", "Określa dostęp do menu kartoteki."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.MnuCzynsze, "Menu - Czynsze i eksploatacja", "Określa dostęp do menu 'Czynsze i eksploatacja'."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.MnuKsiegi, "Menu - Księgi", "Określa dostęp do menu 'Księgi'."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.MnuRozliczenia, "Menu - Rozliczenia", "Określa dostęp do menu 'Rozliczenia'."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.MnuRozrachunki, "Menu - Rozrachunki", "Określa dostęp do menu 'Rozrachunki'."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Ustawienia, "Ustawienia - zarządzanie", "Określa dostęp do zarządzania licencjami."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Bo, "Bilans otwarcia kont", "Określa dostęp do bilansu otwarcia."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.RodzajeOdsetek, "Rodzaje odsetek", "Określa dostęp do definiowania rodzajów i wysokości odsetek."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.KartotekaKonta, "Kartoteka konta", "Określa dostęp do przeglądania zapisów kont księgowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.ObrotyISalda, "Obroty i salda kont", "Określa dostęp do przeglądania obrotów kont księgowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Dziennik, "Dziennik", "Określa dostęp do przeglądania zapisów dziennika."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DokumentyVat, "Dokumenty vat", "Określa dostęp do edycji dokumentów vat."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.TypyVat, "Typy vat", "Określa dostęp do definiowania typów vat."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.StawkiVat, "Stawki vat", "Określa dostęp do definiowania stawek vat."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.JednostkiMiar, "Jednostki miar", "Określa dostęp do definiowania jednostek miar."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.TypyLokali, "Typy lokali", "Określa dostęp do definiowania typów lokali w zasobach."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Nieruchomosci, "Nieruchomości", "Określa dostęp do definiowania nieruchomości."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.ZestawySkladnikow, "Zestawy składników opłat", "Określa dostęp do definiowania zestawów składników opłat."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Skladniki, "Składniki opłat", "Określa dostęp do definiowania składników opłat."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Osiedla, "Osiedla", "Określa dostęp do definiowania osiedli."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Budynki, "Budynki", "Określa dostęp do definiowania budynków."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.RozrachunkiKonta, "Rozrachunki konta", "Określa dostęp do rozrachunków kont."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.RozrachunkiLokal, "Rozrachunki z płatnikami lokali", "Określa dostęp do rozrachunków z płatnikami lokali."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.TypyNaliczen, "Typy dokumentów naliczeń", "Określa dostęp do definiowania dokumentów opłat."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.TypyMiernikow, "Typy mierników", "Określa dostęp do definiowania typów mierników."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DokumentyCzynszowe, "Dokumenty czynszowe", "Określa dostęp do dokumentów czynszowych."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Teksty, "Treści pism", "Określa dostęp do definiowania treści pism."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.RachunkiBankowe, "Rachunki bankowe", "Określa dostęp do definiowania rachunków bankowych."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.TypyDokumentowPozaksiegowych, "Typy dokumentów pozaksięgowych", "Określa dostęp do definiowania typów dokumentów pozaksięgowych."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.MnuEwPoza, "Menu - Ew. pozaksięgowa", "Określa dostęp do menu 'Ew. pozaksięgowa'."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.PlanKontPoza, "Konta pozaksięgowe", "Określa dostęp do definiowania kont pozaksięgowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DokumentyPozaksiegowe, "Dokumenty pozaksięgowe", "Określa dostęp do dokumentów pozaksięgowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.RozrachunkiKs, "Rozrachunki kont księgowych", "Określa dostęp do listy rozrachuków kont księgowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.RozrachunkiPoza, "Rozrachunki kont pozaksięgowych", "Określa dostęp do listy rozrachuków kont pozaksięgowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Zasoby, "Zasoby mieszkaniowe", "Określa dostęp do przeglądania zasobów."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.TworzenieKopii, "Tworzenie kopii danych", "Określa dostęp do tworzenia kopii danych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.RestoreDatabase, "Odtwarzanie kopii bazy danych", "Określa dostęp do odtworzenia kopii bazy danych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.KartotekaKontaPoza, "Kartoteka konta pozaksięgowego", "Określa dostęp do przeglądania zapisów kont pozaksięgowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.ObrotyISaldaPoza, "Obroty i salda kont pozaksięgowych", "Określa dostęp do przeglądania obrotów kont pozaksięgowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.TypyRozliczen, "Typy rozliczeń", "Określa dostęp do definiowania typów rozliczeń."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Rozliczenia, "Rozliczenia", "Określa dostęp do wprowadzania dokumentów rozliczeń."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.RaportyKs, "Raporty księgowe", "Określa dostęp do wykonywania raportów w ewidencji księgowej."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DefKasa, "Kasy - definiowanie", "Określa dostęp do definiowania kas."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.MnuKasa, "Menu - Kasa", "Określa dostęp do menu kasy."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DokumentyKasowe, "Dokumenty kasowe", "Określa dostęp do dokumentów kasowych."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.MnuDzialTech, "Menu - Dział techniczny", "Określa dostęp do menu spraw technicznych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DzialTechDef, "Dział techniczny - definiowanie", "Określa dostęp do menu definiowania spraw technicznych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DzialTechUsterki, "Dział techniczny - Usterki", "Określa dostęp do zgłoszeń o usterkach technicznych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DzialTechZasoby, "Dział techniczny - Zasoby ", "Określa dostęp do zasobów działu technicznego."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.InternetMnu, "Menu - Internet", "Określa dostęp do menu funkcji obsługi internetowej kartoteki lokatora."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.InternetAkt, "Internetowa kartoteka - Aktualizacja", "Określa dostęp funkcji aktualizacji informacji w internetowej kartotece lokatora."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.InternetCfg, "Internetowa kartoteka - Konfiguracja", "Określa dostęp do funkcji konfiguracji internetowej kartoteki lokatora."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Przelewy, "Druk przelewów", "Określa dostęp do funkcji drukowania blankietów przelewów."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.ImportWyciagowBankowych, "Import zbiorczych wyciągów bankowych", "Określa dostęp do funkcji importowania wyciągów bankowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DokumentyZewnetrzne, "Dokumenty zewnętrzne", "Określa dostęp do systemu dokumentów zewnętrznych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.MnuEwidencja, "Menu - Ewidencja", "Określa dostęp do menu Ewidencja."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Search, "Wyszukiwanie osób / firm", "Określa dostęp do funkcji wyszukiwania osób i firm."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.WysylanieWiadomosciEMail, "Wysyłanie korespondencji E-mail", "Określa dostęp do funkcji wysyłania korespondencji E-mail."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.RozrachunkiKontKsWlascicieliLokali, "Rozrachunki z właścicielami lokali", "Określa dostęp do rozrachunków z właścicielami lokali."))
        'Sprzedaz / Magazyn
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.MnuSprzedazMagazyn, "Menu - Sprzedaż / Magazyn", "Określa dostęp do menu 'Sprzedaż / Magazyn'."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.SprzedazMagazynGrupyTowarow, "Definiowanie grup towarów", "Określa dostęp do definiowania grup towarów."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.SprzedazMagazynTowary, "Definiowanie towarów / usług", "Określa dostęp do definiowania towarów."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.SprzedazMagazynMagazyny, "Definiowanie magazynów", "Określa dostęp do definiowania magazynów."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.SprzedazMagazynRodzajeDokumentowSprzedazy, "Definiowanie rodzajów dokumentów sprzedaży", "Określa dostęp do definiowania rodzajów dokumentów sprzedaży."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.SprzedazMagazynRodzajeDokumentowMagazynowych, "Definiowanie rodzajów dokumentów magazynowych", "Określa dostęp do definiowania rodzajów dokumentów magazynowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DokumentyMagazynowe, "Dokumenty magazynowe", "Określa dostęp do dokumentów magazynowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DokumentySprzedazy, "Dokumenty sprzedaży", "Określa dostęp do dokumentów sprzedaży."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.SprzedazMagazynZatwierdzanieDokumentowMagazynowych, "Dokumenty magazynowe - zatwierdzanie", "Określa dostęp do zatwierdzania dokumentów magazynowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.SekretariatDefRejestrySpraw, "Sekretariat - rejestry spraw", "Określa dostęp do definiowania rejestrów spraw."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.SekretariatSprawy, "Sekretariat - sprawy", "Określa dostęp do spraw."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.MnuSekretariat, "Menu - Sekretariat", "Określa dostęp do menu 'Sekretariat'."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.SekretariatDefRejestryUmow, "Sekretariat - rejestry umów", "Określa dostęp do definiowania rejestrów umów."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.SekretariatUmowy, "Sekretariat - umowy", "Określa dostęp do ewidencji umów."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DzialTechnicznyUmowy, "Dział techniczny - Umowy", "Określa dostęp do ewidencji umów."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.WysylanieSMS, "Wysyłanie SMS", "Określa dostęp do funkcji wysyłania wiadomości SMS."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DzialCzlonkowski, "Dział członkowski", "Określa dostęp do inf. działu członkowskiego."))
        'deklaracje VAT
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.FormularzeVat, "Deklaracje VAT", "Określa dostęp do deklaracji VAT."))
        'JPK_VAT
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.JpkVat, "JPK_VAT", "Określa dostęp do generowania JPK VAT."))
        'Głosowania
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Glosowania, "Głosowania", "Określa dostęp do zarządzania głosowaniami."))
        'Dokumenty IKM
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.InternetDokIkm, "Dokumenty IKM", "Określa dostęp do dokumentów zamieszczanych w IKM."))
        'Sposoby zapłaty
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.SposobyZaplaty, "Sposoby zapłaty", "Określa dostęp do definiowania sposobów zapłaty."))

        'Jpk 1.0
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.Jpk_1_0, "JPK (FA, KR, MAG, WB)", "Określa dostęp do generowania plików JPK."))

        ' Sprawozdania KRS
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.SprawozdaniaKRS, "Sprawozdania KRS", "Określa dostęp do sprawozdań KRS."))

        'Moje sprawy
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.MojeSprawy, "Moje sprawy", "Określa dostęp do spraw zleconych użytkownikowi."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.FiltrMojeSprawy, "Moje sprawy - filtrowanie ", "Określa dostęp do filtrowania spraw zleconych użytkownikowi."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.GlobalImportDokKs, "Import dokumentów do wszystkich ewidencji", "Określa dostęp do funkcji importowania dokumentów księgowych do wszystkich ewidencji jednocześnie."))
        'Cechy zapisów
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DefCechyZapisow, "Definiowanie cech zapisów księgowych", "Określa dostęp do definiowania cech zapisów księgowych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.ObrotyCechZapisow, "Obroty i salda cech zapisów księgowych", "Określa dostęp do obrotów i sald cech zapisów księgowych."))
        'formaty wyciągow bankowych csv
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.FormatyWbCsv, "Definiowanie formatów importu wyciągów bankowych CSV", "Określa dostęp do definiowania importu wyciągów bankowych w formacie CSV."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.DzialTechSwiadectwaEnergetyczne, "Dział techniczny - Świadectwa energetyczne", "Określa dostęp do ewidencji świadectw energetycznych."))

        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.GlobalGlosyIkm, "Głosowania - pobieranie z IKM do wszystkich ewidencji", "Pozwala pobierać głosy z IKM do wszystkich ewidencji jednocześnie."))
        'środki trwałe
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.MnuSrodkiTrwale, "Menu - Środki trwałe", "Określa dostęp do menu 'Środki trwałe'."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.STDefiniowanie, "Środki trwałe - definiowanie", "Określa dostęp do definiowania funkcjonalności środków trwałych."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.STSrodkiTrwale, "Środki trwałe - dokumenty, tabela", "Określa dostęp do dokumentów i tabeli środków trwałych."))

        'KSeF
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.KsefDef, "Ksef - definiowanie", "Określa dostęp do definiowania parametrów Ksef."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.KsefRead, "Ksef - pobieranie dokumentów", "Określa dostęp do pobierania dokumentów z Ksef."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.KsefWrite, "Ksef - wysyłanie dokumentów", "Określa dostęp do wysyłania dokumentów do Ksef."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.KsefDokumentyKsef, "Ksef - przeglądanie dokumentów", "Określa dostęp do okna przeglądania dokumentów Ksef."))
        lObjSecRoles.Add(New CSecurityRole(lDb, CSecurityRoles.eRoleValue.KsefDokumentyOznaczanie, "Ksef - oznaczanie dokumentów", "Określa dostęp do oznaczania dokumentów Ksef."))
        ' The caller gets a catalog that no other call holds. Its roles were each built with lDb,
        ' although the collection's own database is Nothing.
        Return lObjSecRoles
    End Function

#End Region

    ''' <summary>
    ''' Name of the table that holds security roles, supplied to CBaseDbCollection through this
    ''' override.
    ''' </summary>
    Protected Overrides Function TableName() As String
        Return "tbSecurityRoles"
    End Function

    ''' <summary>
    ''' Name this collection reports to the base class as its inner name; it is the table name
    ''' without the tb prefix.
    ''' </summary>
    Protected Overrides Function InnerName() As String
        Return "SecurityRoles"
    End Function

    ''' <summary>
    ''' Builds one role bound to this collection's Db and fills it from the given id. lObjParent is
    ''' not used, so the role gets no link to a parent object. Each call makes a new CSecurityRole,
    ''' even for an id that was loaded before.
    ''' </summary>
    Protected Overrides Function GetDbObjectItem(ByVal lIntId As Integer, ByVal lObjParent As CBaseDbObject) As CBaseDbObject
        Dim lObjSecRole As New CSecurityRole(Me.Db)
        lObjSecRole.Fill(lIntId)
        Return lObjSecRole
    End Function

#Region "Funkcje"

    ''' <summary>
    ''' Linear search over whatever this collection holds, whether it came from GetAllRoles or from
    ''' the database. It returns the role object itself, not a copy made here. The declared Nothing
    ''' only serves as the loop variable's start value.
    ''' </summary>
    Friend Function GetSecurityRole(ByVal lRoleValue As eRoleValue) As CSecurityRole
        Dim lObjRole As CSecurityRole = Nothing
        For Each lObjRole In Me
            ' Compares enum values, and the first entry with a matching RoleValue wins. A
            ' GetAllRoles catalog holds each member once, so there the first match is the only
            ' one. For example, a lookup for Search (64) stops at that entry.
            ' KsefDokumentyOznaczanie (106), the last entry added, is reached after all 107
            ' comparisons if the collection keeps insertion order.
            If lObjRole.RoleValue = lRoleValue Then
                Return lObjRole
            End If
        Next
        ' Reached when nothing matches, which covers an empty collection and a catalog lookup for
        ' eRoleValue.None.
        Return Nothing
    End Function

#End Region
End Class
