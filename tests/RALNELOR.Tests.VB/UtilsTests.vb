Imports RALNELOR.Utils.Cache
Imports RALNELOR.Utils.Cache.Cache
Imports RALNELOR.Utils.DataTypes
Imports RALNELOR.Utils.DataTypes.Extensions

' Tests that set the app's settings or UserAuth.Current must not run beside each other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Person and PersonDto share the same properties, so AutoMap can pair them both ways. PersonView
''' has a read-only Name fixed at "view".
''' </summary>
Public Class Person
    Public Property Name As String
    Public Property Age As Integer
End Class

Public Class PersonDto
    Public Property Name As String
    Public Property Age As Integer
End Class

Public Class PersonView
    Public ReadOnly Property Name As String = "view"
    Public Property Age As Integer
End Class

Public Class DataMapTests

    <Fact>
    Public Sub MapsAndCopiesBothWays()
        Dim mm As New RALNELOR.Utils.DataMap.MappingManager()
        Dim map = mm.Map(Of Person, PersonDto)().AutoMap()
        ' Map returns the same mapping object when asked again for the same pair of types.
        Assert.Same(map, mm.Map(Of Person, PersonDto)())
        Dim dto = map.CreateFrom(New Person With {.Name = "Ann", .Age = 40})
        Assert.Equal("Ann", dto.Name)
        Assert.Equal(40, dto.Age)
        Dim p As New Person
        ' Copy runs the mapping backwards, from the right-hand type onto an existing left-hand
        ' object.
        map.Copy(New PersonDto With {.Name = "Bob", .Age = 7}, p)
        Assert.Equal("Bob", p.Name)
        Assert.Equal(7, p.Age)
    End Sub

    <Fact>
    Public Sub MappingRefusesAMissingRightSetter()
        Dim g As Func(Of Person, Object) = Function(x) x.Name
        Dim s As Action(Of Person, Object) = Sub(x, o) x.Name = o
        Dim rg As Func(Of PersonDto, Object) = Function(x) x.Name
        ' Both mapping classes must reject a missing right-hand setter with ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() New RALNELOR.Utils.DataMap.Mapping(Of Person, PersonDto)(g, s, rg, Nothing))
        Assert.Throws(Of ArgumentNullException)(Function() New RALNELOR.Utils.DataTypes.Mapping(Of Person, PersonDto)(g, s, rg, Nothing))
    End Sub

    <Fact>
    Public Sub ReadOnlyPropertiesAndCopyActionsMapOneWay()
        Dim copied As String = Nothing
        ' The copy action runs during CreateFrom, with the Person as its first argument.
        Dim map = New RALNELOR.Utils.DataMap.MappingManager().Map(Of Person, PersonView)().AutoMap().AddCopyAction(Sub(x, v) copied = x.Name)
        Dim view = map.CreateFrom(New Person With {.Name = "Ann", .Age = 40})
        Assert.Equal({"view", "Ann", "40"}, {view.Name, copied, view.Age.ToString()})
        Dim p As New Person
        map.Copy(New PersonView With {.Age = 7}, p)
        ' CreateFrom left the view's read-only Name as "view", but copying back does overwrite the
        ' Person's Name, so that property maps only from right to left.
        Assert.Equal({"view", "7"}, {p.Name, p.Age.ToString()})
        ' TypeMapping is expected to behave the same as the DataMap version.
        Dim map2 = New RALNELOR.Utils.DataTypes.TypeMapping(Of Person, PersonView)().AutoMap().AddCopyAction(Sub(x, v) copied = x.Name)
        view = map2.CreateFrom(New Person With {.Name = "Bob", .Age = 41})
        Assert.Equal({"view", "Bob", "41"}, {view.Name, copied, view.Age.ToString()})
        map2.Copy(New PersonView With {.Age = 8}, p)
        Assert.Equal({"view", "8"}, {p.Name, p.Age.ToString()})
    End Sub

End Class

Public Class DataTypesTests

    Private Class NamedLog
        Inherits MemoryLogger
        ''' <summary>
        ''' Exposes the protected LogEventToString so a test can choose the log name a line is
        ''' written with.
        ''' </summary>
        Public Function Line(logName As String, Optional ex As Exception = Nothing) As String
            Return LogEventToString(logName, New LogEvent("m", ILogEvent.LogTypeEnum.Info, ex))
        End Function
    End Class

    <Fact>
    Public Sub BagCountsCopies()
        Dim b As New Bag(Of String)
        b.Add("a") : b.Add("a") : b.Add("b")
        ' Two adds of "a" count 2. RemoveOne returns the count left, drops the key at 0, and
        ' returns -1 for a missing key.
        Assert.Equal(2, b("a"))
        Assert.Equal(1, b.RemoveOne("a"))
        Assert.Equal(0, b.RemoveOne("a"))
        Assert.False(b.Contains("a"))
        Assert.Equal(-1, b.RemoveOne("a"))
    End Sub

    <Fact>
    Public Sub TwoWayDictionaryLooksUpBothWays()
        Dim d As New TwoWayDictionary(Of Integer, String)
        d.Add(1, "one")
        Assert.Equal("one", d.getRight(1))
        Assert.Equal(1, d.getLeft("one"))
        ' Re-adding left 1 replaces its right, so "one" is gone. Adding "uno" under 2 then moves
        ' it off 1, and RemoveRight removes the whole pair.
        d.Add(1, "uno")
        Assert.False(d.containsRight("one"))
        d.Add(2, "uno")
        Assert.False(d.containsLeft(1))
        d.RemoveRight("uno")
        Assert.False(d.containsLeft(2))
    End Sub

    <Fact>
    Public Sub RollingDateRollsOverToANewPeriod()
        Dim old As DateTime
        ' A daily rolling date started yesterday. The first isCurrentDate call reports false,
        ' rolls to today and raises DateChanged with the old date; the second call reports true.
        Dim rd As New RollingDate(RollingDate.DAY, DateTime.Now.AddDays(-1))
        AddHandler rd.DateChanged, Sub(o, n) old = o
        Assert.False(rd.isCurrentDate())
        Assert.True(rd.isCurrentDate())
        Assert.Equal(DateTime.Now.Date, rd.CurrentDate.Date)
        Assert.Equal(DateTime.Now.AddDays(-1).Date, old.Date)
    End Sub

    <Fact>
    Public Sub Crc32OfTheCheckString()
        ' The expected value is the standard CRC-32 check value for the ASCII string 123456789.
        Assert.Equal(&HCBF43926UI, Crc32.ComputeChecksum(System.Text.Encoding.ASCII.GetBytes("123456789")))
    End Sub

    <Fact>
    Public Sub MemoryLoggerKeepsTheNewestEvents()
        ' Capacity 2 keeps only the two newest events, each tagged with the logger's name.
        Dim log As New MemoryLogger(2) With {.Name = "app"}
        log.Info("one") : log.Warn("two") : log.Error("three", New Exception("x"))
        Assert.Equal({"two", "three"}, log.Events().Select(Function(e) e.Message).ToArray())
        Assert.Equal("app", log.Events().First().LogName)
        ' Warn and Error both rank at or above Info, so the filter keeps both.
        Assert.Equal({"two", "three"}, log.Events().Where(Function(e) e.LogType >= ILogEvent.LogTypeEnum.Info).Select(Function(e) e.Message).ToArray())
    End Sub

    <Fact>
    Public Sub LogLineCarriesTheLogNamePassedIn()
        ' A line starts with the log name passed in, and an exception's message is followed by a
        ' line break.
        Assert.StartsWith("orders" & Environment.NewLine, New NamedLog().Line("orders"))
        Assert.Contains("x" & Environment.NewLine, New NamedLog().Line("orders", New Exception("x")))
    End Sub

    <Fact>
    Public Sub ReflectionHelpers()
        ' Is on a Type checks assignability to the type argument; on an ordinary value it checks
        ' the value's type.
        Assert.True(GetType(List(Of Integer)).Is(Of IEnumerable(Of Integer))())
        Assert.False("s".Is(Of Person)())
        Dim p = New Person With {.Name = "Ann", .Age = 3}.CopyProperties(New Person)
        Assert.Equal("Ann", p.Name)
        ' The core library's assembly, where String lives, is refused, while this test assembly is
        ' allowed.
        Assert.False(ReflectionHelper.okToReflect(GetType(String).Assembly))
        Assert.True(ReflectionHelper.okToReflect(GetType(Person).Assembly))
    End Sub

End Class

Public Class CacheTests

    <Fact>
    Public Sub TimedCacheAnswersOnlyLiveEntries()
        Dim c As New TimedCache(Of String, Integer)
        c.Add("live", 5, TimeSpan.FromMinutes(1))
        ' An entry can expire after a TimeSpan or at an absolute time. One added with a past time
        ' is never returned.
        c.Add("old", 6, DateTime.Now.AddSeconds(-1))
        Dim v As Integer
        Assert.True(c.TryGetValue("live", v))
        Assert.Equal(5, v)
        Assert.False(c.TryGetValue("old", v))
        Assert.False(c.TryGetValue("missing", v))
        ' The single-value cache answers false when empty or expired, and true once a live value
        ' is added.
        Dim one As New TimedCache(Of Integer)
        Assert.False(one.TryGetValue(v))
        one.Add(8, DateTime.Now.AddSeconds(-1))
        Assert.False(one.TryGetValue(v))
        one.Add(9, TimeSpan.FromMinutes(1))
        Assert.True(one.TryGetValue(v))
    End Sub

    <Fact>
    Public Sub TimedDictionaryCacheExpires()
        Dim c As New TimedDictionaryCache(Of Integer, String)
        c.Add(1, "a", TimeSpan.FromMinutes(1))
        c.Add(2, "b", DateTime.Now.AddSeconds(-1))
        Assert.Equal("a", c(1))
        ' An expired entry reads as Nothing, and Exists reports false.
        Assert.Null(c(2))
        Assert.False(c.Exists(2))
    End Sub

    <Fact>
    Public Sub FetchCacheFetchesValueTypesOnceAndAgainAfterExpiry()
        Dim calls = 0
        Dim f As New TimedDictionaryCacheFetch(Of Integer, Single)
        f.FetchMethod = Function(k)
                            calls += 1
                            Return (k * 1.5F, True)
                        End Function
        ' The first Get fetches 2 × 1.5 = 3.0 and caches it, so the second Get does not call
        ' FetchMethod again.
        Assert.Equal(3.0F, f.Get(2))
        Assert.Equal(3.0F, f.Get(2))
        Assert.Equal(1, calls)
        ' A past expiry makes the added 1.0 expire at once. With a future expiry restored, Get(4)
        ' fetches 4 × 1.5 = 6.0 once and caches it, bringing calls to 2.
        f.GetAbsoluteExpires = Function() DateTime.Now.AddSeconds(-1)
        f.Add(4, 1.0F)
        f.GetAbsoluteExpires = Function() DateTime.Now.AddHours(1)
        Assert.Equal(6.0F, f.Get(4))
        Assert.Equal(6.0F, f.Get(4))
        Assert.Equal(2, calls)
    End Sub

    <Fact>
    Public Sub MRUKeyCacheEvictsTheLeastRecentlyUsed()
        Dim c As New MRUKeyCache(Of String, Integer)(2)
        c.Add("a", 1) : c.Add("b", 2)
        ' Reading "a" makes it the most recent, so adding "c" evicts "b". Re-adding "c" updates
        ' its value and keeps the order c then a, newest first.
        Assert.Equal(1, c.GetValue("a"))
        c.Add("c", 3)
        Assert.False(c.Exists("b"))
        c.Add("c", 30)
        Assert.Equal({"c", "a"}, c.Keys().ToArray())
        Assert.Equal(30, c.GetValue("c"))
        Dim mru As New MRUKeyCache(Of Integer, Integer)(50)
        ' A reader and a writer hit 100 keys at once against a capacity of 50. Afterwards exactly
        ' 50 keys must remain, and each must report Exists.
        Dim reader = Task.Run(Sub()
                                  For i = 0 To 500000
                                      mru.GetValue(i Mod 100)
                                  Next
                              End Sub)
        For i = 0 To 500000
            mru.Add(i Mod 100, i)
        Next
        reader.Wait()
        Assert.Equal(50, mru.Keys().Count())
        Assert.All(mru.Keys(), Sub(k) Assert.True(mru.Exists(k)))
    End Sub

End Class
