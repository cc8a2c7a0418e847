using System;
using System.Collections.Generic;
using iExplorer.Database_Parsing.Backups.Address_Book;
using Xunit;

namespace iExplorer.Tests
{
    // The contacts exports, the address book reader and the call history and voicemail readers that
    // name a caller all need ABPerson or a reader holding it, which don't load under Mono. What loads
    // is the key a value of the ABMultiValue table is filed under, the one a caller's number is
    // looked up by.
    public class ContactsTests
    {
        static string Key(int property, string value) => new ABMultiValue(new Dictionary<string, object>
        {
            { "UID", 1L }, { "identifier", 0L }, { "label", 1L }, { "property", (long)property }, { "value", value }, { "record_id", 7L }
        }, null).valueAsDictKey;

        [Fact]
        public void ValuesAreFiledUnderTheKeyACallerIsLookedUpBy()
        {
            Assert.Equal("5551234567", Key(ABMultiValue.PropertyPhone, "+1 (555) 123-4567"));
            Assert.Equal("5551234567", Key(ABMultiValue.PropertyPhone, "555.123.4567"));
            Assert.Equal("ann@example.com", Key(ABMultiValue.PropertyEmail, "ann@example.com"));
            Assert.Null(Key(ABMultiValue.PropertyURL, "http://example.com"));
            Assert.Null(Key(ABMultiValue.PropertyPhone, " "));
        }

        [Fact]
        public void SingleValuePropertyIsKeyedByItsName()
        {
            var type = typeof(ABMultiValue).Assembly.GetType("iExplorer.Database_Parsing.Backups.Address_Book.ABSingleValueProperty");
            var property = (ABMultiValue)Activator.CreateInstance(type, new object[] { null });
            type.GetField("keyName").SetValue(property, "Nickname");

            Assert.Equal("Nickname", property.MVKey);
        }
    }
}
