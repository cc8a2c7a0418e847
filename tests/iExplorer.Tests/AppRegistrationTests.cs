using Xunit;

namespace iExplorer.Tests
{
    /// <summary>
    /// The registration rule refuses keys made up here (no valid key is made).
    /// </summary>
    public class AppRegistrationTests
    {
        [Theory]
        [InlineData("")]
        [InlineData("ABCDE-FGHIJ")]
        [InlineData("12345-12345-12345-12345-123456")]
        [InlineData("ZZZZZ-ZZZZZ-ZZZZZ-ZZZZZ-ZZZZZ")]
        [InlineData("ABCDE-FGHiJ-KLMNO-PQRST-UVWXY")]
        [InlineData("OOOOO-OOOOO-OOOOO-OOOOO-OOOOO")]
        public void MadeUpKeysAreRefusedForBothVersions(string key)
        {
            Assert.False(RegistrationManager.RegistrationKeyIsValid(key));
            Assert.False(RegistrationManager.CheckRegKeyOf25Chars(key, RegistrationManager.SALT_FOR_IEXLPORER_3));
        }

        [Fact]
        public void WithoutAStoredKeyTheAppIsNotRegistered()
        {
            Assert.False(RegistrationManager.AppIsRegistered);
            Assert.Equal(RegistrationManager.IERegistrationStatus.IsNotRegistered, RegistrationManager.RegistrationStatus);
            Assert.Null(RegistrationManager.SharedInstance.PrettyRegKeyString);
        }
    }
}
