Imports BraveRia
Imports OpenTK

''' <summary>
''' Tests of the shared Helper routines: bounding boxes over several point arrays, scaling data in
''' place, text forms of vectors and colours, the display budget for entity data, value encryption
''' and random keys.
''' </summary>
Public Class HelperTests

    <Fact>
    Sub BoundsSpanEveryBox()
        ' Bounds takes the minimum and maximum per axis over every array passed: x runs from -4 to
        ' 3, y from 2 to 9 and z from -2 to 1.
        Dim box = Helper.Bounds({New Vector3(1, 5, -2), New Vector3(3, 2, 0)}, {New Vector3(-4, 9, 1)})
        Assert.Equal({New Vector3(-4, 2, -2), New Vector3(3, 9, 1)}, box)
    End Sub

    <Fact>
    Sub AutoScaleGrowsSmallAndShrinksHugeModels()
        Dim data As New List(Of Vector3()()) From {New Vector3()() {New Vector3() {New Vector3(5000, 0, 0)}}}
        Dim box = {New Vector3(0), New Vector3(5000, 0, 0)}
        ' With default limits, a model 5000 long is divided by 1000 to 5, and the box array passed
        ' in is scaled in place along with the data; True means it scaled.
        Assert.True(Helper.AutoScaleData(data, box))
        Assert.Equal(New Vector3(5, 0, 0), data(0)(0)(0))
        Assert.Equal(New Vector3(5, 0, 0), box(1))

        data(0)(0)(0) = New Vector3(0.5F, 0, 0)
        box = {New Vector3(0), New Vector3(0.5F, 0, 0)}
        ' With the extra arguments 1 and 1000, a model 0.5 long is multiplied by 1000 to 500.
        Assert.True(Helper.AutoScaleData(data, box, 1, 1000))
        Assert.Equal(New Vector3(500, 0, 0), data(0)(0)(0))
        ' A model 500 long is left alone under the defaults, and the call returns False.
        Assert.False(Helper.AutoScaleData(data, {New Vector3(0), New Vector3(500, 0, 0)}))
    End Sub

    <Fact>
    Sub FormatsVectorsAndColours()
        Assert.Equal("1|-2|3", Helper.Vector3ToString(New Vector3(1, -2, 3)))
        ' The index 258 comes out as four characters, low byte first (258 = 2 + 1 × 256, so 2, 1,
        ' 0, 0), followed by red, green and blue; with a byte count of 1 only the low byte is
        ' kept.
        Assert.Equal(Chr(2) & Chr(1) & Chr(0) & Chr(0) & Chr(10) & Chr(20) & Chr(30), Helper.IndexedColor(258, Color.FromArgb(10, 20, 30)))
        Assert.Equal(Chr(2) & Chr(10) & Chr(20) & Chr(30), Helper.IndexedColor(258, Color.FromArgb(10, 20, 30), 1))
        ' Alpha, red, green and blue as two hex digits each: 255, 10, 20 and 30 give FF, 0A, 14
        ' and 1E.
        Assert.Equal("FF0A141E", Helper.ColorToARGB(Color.FromArgb(10, 20, 30)))
    End Sub

    Private Shared Function Entities(ParamArray lengths As Integer()) As List(Of Vector3()())
        ' Each entity is an array of n empty triangle slots (upper bound n - 1), so its Length is
        ' the number asked for.
        Return lengths.Select(Function(n) New Vector3(n - 1)() {}).ToList()
    End Function

    <Fact>
    Sub ValidDataSizeReportsWhatMayBeShownAndShrinksToTheBudget()
        ' ValidDataSize sets these three flags by reference and returns True only when it had to
        ' shorten the data.
        Dim facets, lines, points As Boolean
        ' Within the facet budget everything shows.
        Assert.False(Helper.ValidDataSize(Entities(10, 10), facets, lines, points))
        Assert.True(facets And lines And points)
        ' Over the facet budget: no points.
        Assert.False(Helper.ValidDataSize(Entities(800000, 800000), facets, lines, points))
        Assert.True(facets And lines And Not points)
        ' Over the point budget: points instead of lines.
        Assert.False(Helper.ValidDataSize(Entities(1500000, 1500000), facets, lines, points))
        Assert.True(facets And points And Not lines)
        ' Over the line budget: the longest entities are cut to the cap (equal lengths included).
        Dim data = Entities(10, 2500000, 2500000)
        Assert.True(Helper.ValidDataSize(data, facets, lines, points))
        Assert.True(facets And Not lines And Not points)
        ' Only the first of the two equally long entities is cut, to 1000000; the short one and
        ' the second long one keep their lengths.
        Assert.Equal({10, 1000000, 2500000}, data.Select(Function(e) e.Length))
    End Sub

    <Fact>
    Sub EncryptedValuesDecryptWithTheirKeyOnly()
        Dim b As Boolean, i As Integer, l As Long, s As Single, d As Double
        Assert.True(Helper.Decrypts("key", Helper.Encrypt("key", True), b) AndAlso b)
        Assert.True(Helper.Decrypts("key", Helper.Encrypt("key", False), b) AndAlso Not b)
        Assert.True(Helper.Decrypts("key", Helper.Encrypt("key", 42), i) AndAlso i = 42)
        Assert.True(Helper.Decrypts("key", Helper.Encrypt("key", 1234567890123L), l) AndAlso l = 1234567890123L)
        Assert.True(Helper.Decrypts("key", Helper.Encrypt("key", 2.5F), s) AndAlso s = 2.5F)
        Assert.True(Helper.Decrypts("key", Helper.Encrypt("key", 0.25R), d) AndAlso d = 0.25R)
        ' Decrypts returns False rather than throwing when the key differs from the one used to
        ' encrypt.
        Assert.False(Helper.Decrypts("other", Helper.Encrypt("key", 42), i))
        Assert.False(Helper.Decrypts("", Helper.Encrypt("key", 42), i))
    End Sub

    <Fact>
    Sub RandomKeysHaveTheLengthAndAlphabetAsked()
        Dim drawn As New HashSet(Of Char)
        ' 300 keys of 8 characters give 2400 draws from 36 characters, so every character is all
        ' but sure to appear.
        For n = 1 To 300
            Dim key = Helper.GenerateRandomKey(8, False, False)
            Assert.Equal(8, key.Length)
            Assert.True(Char.IsDigit(key(0)) OrElse Char.IsLower(key(0)))
            drawn.UnionWith(key)
        Next
        Assert.True(drawn.All(Function(c) Char.IsDigit(c) OrElse (c >= "a"c AndAlso c <= "z"c)))
        ' The last character of the range is drawn too.
        Assert.Contains("z"c, drawn)
        ' With both flags set, 200 characters include at least one capital letter.
        Assert.Contains(Helper.GenerateRandomKey(200, True, True), Function(c) Char.IsUpper(c))
    End Sub
End Class
