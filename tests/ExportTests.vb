Imports System.Text.RegularExpressions

Public Class ExportTests

    ''' <summary>
    ''' Returns the id attribute of each &lt;o&gt; element in file order; for &lt;o
    ''' KodTowaru="KUBEK-01" id="1" ...&gt; it yields "1". The pattern needs another attribute
    ''' before id.
    ''' </summary>
    Private Function Towary(xml As String) As String()
        Return Regex.Matches(xml, "<o [^>]* id=""(\d+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray
    End Function

    <Fact>
    Public Sub PelnyPlik_WyslanyNaFTP()
        Dim k = Przygotuj()
        Eksportuj()
        Dim xml = Tekst(k, "ftp", "Eksport_.xml")
        Assert.Contains("<o KodTowaru=""KUBEK-01"" id=""1"" url=""http://sklep.example/kubek"" price=""12.5000"" avail=""3"" stock=""7.0000"" weight=""0.35"">", xml)
        Assert.Contains("<cat> <![CDATA[Dom/Kuchnia]]> </cat>", xml)
        Assert.Contains("<main url=""Http://witryna.pl/image/1#1.jpg""/>", xml)
        Assert.Contains("<i url=""Http://witryna.pl/image/1#2.jpg""/>", xml)
        Assert.Contains("<main url=""Http://witryna.pl/image/2#1.jpg""/>", xml)
        Assert.Contains("<name> <![CDATA[Doniczka żółta]]> </name>", xml)
        Assert.Contains("<![CDATA[<p>Kubek z uchem.</p>]]>", xml)
        Assert.Contains("<a name=""EAN""> <![CDATA[5901234123457]]> </a>", xml)
        Assert.Contains("<a name=""Producent""> <![CDATA[]]> </a>", xml)
        Assert.Equal({"1", "2", "3"}, Towary(xml))
        ' Each image is saved as id#n.jpg. The names are sorted so the check does not depend on
        ' directory order.
        Assert.Equal({"1#1.jpg", "1#2.jpg", "2#1.jpg"}, Directory.GetFiles(k & "zdjecia").Select(Function(p) Path.GetFileName(p)).OrderBy(Function(p) p))
        ' A successful send leaves the export folder empty and puts a copy of the same file in the
        ' sent folder.
        Assert.Empty(Directory.GetFiles(k & "eksport"))
        Assert.Equal(xml, Tekst(k, "wyslane", "Eksport_.xml"))
        ' LOG_* is the program's log; JK_LOG_* is the library log written by LOG_Zapisz_do_LOGu.
        Assert.Contains("Eksport przebiegł pomyślnie. [", Tekst(Directory.GetFiles(k & "log", "LOG_*")(0)))
        Assert.Contains("Wynik zapytania SQL dane pobrane.", Tekst(Directory.GetFiles(k & "log", "JK_LOG_*")(0)))
    End Sub

    <Fact>
    Public Sub MalyPlik_TylkoAtrybuty()
        Dim k = Przygotuj()
        Rejestr_Zapisz("Rodzaj pliku < Mały / Duży >", "Mały", False)
        Eksportuj()
        Dim xml = Tekst(k, "ftp", "Eksport_.xml")
        Assert.Equal({"1", "2", "3"}, Towary(xml))
        ' Removing every <o ...></o> pair with its surrounding whitespace, and all CRLFs, must
        ' leave only the declaration and an empty offers root. So in the small file no product
        ' element has children.
        Assert.Equal("<?xml version=""1.0"" encoding=""utf-8""?><offers xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" version=""1""></offers>",
                     Regex.Replace(xml, "\s*<o [^>]*>\s*</o>\s*|\r\n", ""))
    End Sub

    <Fact>
    Public Sub BladFTP_PlikZostajeIIdzieNastepnym()
        Dim k = Przygotuj()
        Dim adres = Rejestr_Odczytaj("Adres FTP", False)
        ' Port 1 on the loopback address refuses the connection, so the FTP send fails.
        Rejestr_Zapisz("Adres FTP", "ftp://127.0.0.1:1/", False)
        ' The name gets a date and time, so the unsent file is unique and distinct from the fixed
        ' name used later.
        Rejestr_Zapisz("Nazwa pliku wynikowego <1- stała / 2 - stała + datetime>", "2", False)
        Eksportuj()
        Dim plik = Path.GetFileName(Directory.GetFiles(k & "eksport").Single)
        Assert.Matches("^Eksport_\d{4}-\d\d-\d\d_\d\d\.\d\d\.\d\d\.xml$", plik)
        Assert.Contains("Eksport z błędami! [", Tekst(Directory.GetFiles(k & "log", "LOG_*")(0)))
        Rejestr_Zapisz("Adres FTP", adres, False)
        Rejestr_Zapisz("Nazwa pliku wynikowego <1- stała / 2 - stała + datetime>", "1", False)
        Eksportuj()
        ' The next run, with a working address, also sends the leftover file. Sorting by length
        ' puts Eksport_.xml before the longer dated name.
        Assert.Equal({"Eksport_.xml", plik}, Directory.GetFiles(k & "ftp").Select(Function(p) Path.GetFileName(p)).OrderBy(Function(p) p.Length))
        Assert.Empty(Directory.GetFiles(k & "eksport"))
    End Sub

    <Fact>
    Public Sub BrakCenyONumerze_NULL_BezPliku()
        Dim k = Przygotuj()
        ' No price with number 9 exists in the test data. The query gives NULL, no file is sent,
        ' and the library log records the error.
        Rejestr_Zapisz("Numer ceny", "9", False)
        Eksportuj()
        Assert.Empty(Directory.GetFiles(k & "ftp"))
        Assert.Contains("Błąd! Wynik zapytania SQL zwrócił NULL!", Tekst(Directory.GetFiles(k & "log", "JK_LOG_*")(0)))
    End Sub

    <Fact>
    Public Sub Demo_DziesiecTowarow()
        Dim k = Przygotuj()
        Using f As New Form1, ikona = f.NotifyIcon1
            Try
                ' Inserts ten copies of product 2, with ids 101 to 110, each assigned to the shop
                ' with a price and a stock row. That makes thirteen products eligible.
                Tabela_WykonajPolecenie_ExecuteReader(
                    "DECLARE @i int = 101 WHILE @i <= 110 BEGIN " &
                    " INSERT INTO CDN.Towary SELECT @i, Twr_Kod, Twr_Nazwa, 0, Twr_URL, Twr_NumerKat, Twr_EAN, Twr_Opis, Twr_JM, NULL, 1 FROM CDN.Towary WHERE Twr_TwrId = 2" &
                    " INSERT INTO CDN.TwrESklep SELECT @i, 1, 2 INSERT INTO CDN.TwrJezykObcy SELECT @i, 2, 'Kopia', 'Kopia'" &
                    " INSERT INTO CDN.TwrCeny SELECT @i, 5, 10 INSERT INTO CDN.TraSElem SELECT @i, @i, @i, 1, 1, 10, '2026-01-10'" &
                    " SET @i = @i + 1 END", True, 0)
                f.Show()
                f.Button_Eksportuj.PerformClick()
            Finally
                ' Finally deletes every row with an id above 100 even if the export throws, so
                ' later tests see the original three products.
                Tabela_WykonajPolecenie_ExecuteReader("DELETE FROM CDN.Towary WHERE Twr_TwrId > 100 DELETE FROM CDN.TwrESklep WHERE Twes_TwrID > 100" &
                    " DELETE FROM CDN.TwrJezykObcy WHERE TwrJ_TwrID > 100 DELETE FROM CDN.TwrCeny WHERE TwC_TwrID > 100 DELETE FROM CDN.TraSElem WHERE TrS_TwrId > 100", True, 0)
            End Try
        End Using
        ' DEMO mode cuts the 13 products to 10 and notes the cut in the program log.
        Assert.Equal(10, Towary(Tekst(k, "ftp", "Eksport_.xml")).Length)
        Assert.Contains("Wersja DEMO eksportuje 10 towarów!", Tekst(Directory.GetFiles(k & "log", "LOG_*")(0)))
    End Sub

End Class
