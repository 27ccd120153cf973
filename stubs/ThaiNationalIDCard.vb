' Stand-in for the ThaiNationalIDCard library, which reads a Thai national ID card in a reader.
' It reads the card in the stand-in reader of SCAPI.vb (the .card file that STUB_CARD names).

Namespace ThaiNationalIDCard
    Public Class Personal
        Public Property Citizenid As String
        Public Property Issuer As String
        Public Property Address As String
        Public Property addrHouseNo As String
        Public Property addrVillageNo As String
        Public Property addrLane As String
        Public Property addrRoad As String
        Public Property addrTambol As String
        Public Property addrAmphur As String
        Public Property addrProvince As String
        Public Property Sex As String
        Public Property Th_Prefix As String
        Public Property Th_Firstname As String
        Public Property Th_Lastname As String
        Public Property En_Prefix As String
        Public Property En_Firstname As String
        Public Property En_Lastname As String
        Public Property Birthday As DateTime
        Public Property Expire As DateTime
        Public Property Issue As DateTime
        Public Property PhotoRaw As Byte()
    End Class

    Public Class ThaiIDCard
        ' The card's fields; Nothing when there is no reader or no card.
        Public Function readAll() As Personal
            Return Read(InsertedCard(), False)
        End Function

        ' readAll with the photo's bytes in PhotoRaw.
        Public Function readAllPhoto() As Personal
            Return Read(InsertedCard(), True)
        End Function

        Private Shared Function Read(card As Dictionary(Of String, String), withPhoto As Boolean) As Personal
            If card Is Nothing Then Return Nothing
            Dim th = Parts(Field(card, "TH_NAME"), 4)
            Dim en = Parts(Field(card, "EN_NAME"), 4)
            Dim addr = Parts(Field(card, "ADDRESS"), 7)
            Return New Personal With {
                .Citizenid = Field(card, "PID"), .Issuer = Field(card, "ISSUER"), .Sex = Field(card, "SEX"),
                .Th_Prefix = th(0), .Th_Firstname = th(1), .Th_Lastname = th(3),
                .En_Prefix = en(0), .En_Firstname = en(1), .En_Lastname = en(3),
                .addrHouseNo = addr(0), .addrVillageNo = addr(1), .addrLane = addr(2), .addrRoad = addr(3),
                .addrTambol = addr(4), .addrAmphur = addr(5), .addrProvince = addr(6),
                .Address = String.Join(" ", addr.Where(Function(p) p <> "")),
                .Birthday = BuddhistDate(Field(card, "BIRTH")),
                .Issue = BuddhistDate(Field(card, "ISSUE")),
                .Expire = BuddhistDate(Field(card, "EXPIRE")),
                .PhotoRaw = If(withPhoto, IO.File.ReadAllBytes(Path.Combine(CardsFolder(), Field(card, "PHOTO"))), Nothing)}
        End Function

        ' A #-separated field cut into n parts (missing parts are empty).
        Private Shared Function Parts(value As String, n As Integer) As String()
            Dim p = value.Split("#"c)
            Array.Resize(p, n)
            Return p.Select(Function(x) If(x, "").Trim).ToArray
        End Function

        ' yyyymmdd of the Buddhist era to a date of the Gregorian calendar.
        Private Shared Function BuddhistDate(value As String) As DateTime
            Return New DateTime(CInt(value.Substring(0, 4)) - 543, CInt(value.Substring(4, 2)), CInt(value.Substring(6, 2)))
        End Function
    End Class
End Namespace
