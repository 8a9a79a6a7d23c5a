/*
 * Tests the desktop registration classes: a provider's registration number is its token followed
 * by twelve uppercase hex digits, the machine id is three hyphen-joined groups of four hex digits
 * that change with the salt, and an unlock code not made for the number is refused.
 */
using SELVEREN.Aspect.Desktop.Licensing;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// The desktop's registration number, sent with activation: token and machine id, without the
    /// handheld's device call.
    /// </summary>
    public class DesktopRegistrationTests
    {
        [Fact]
        public void Registration_number_is_the_token_and_twelve_hex_digits_of_this_machine()
        {
            var provider = new DesktopRegistrationProvider("IMD0", string.Empty);

            var number = provider.GetRegistrationNumber();

            Assert.Matches("^IMD0[0-9A-F]{12}$", number);
            // A second provider built with the same arguments must give the same number, so the
            // number cannot vary from one provider instance to the next on this machine.
            Assert.Equal(number, new DesktopRegistrationProvider("IMD0", string.Empty).GetRegistrationNumber());
        }

        [Fact]
        public void Machine_id_is_grouped_by_four_and_depends_on_the_salt()
        {
            var generator = new DesktopIdGenerator();

            Assert.Matches("^[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{4}$", generator.GetUniqueId("SALT"));
            // Two calls with different salts must give different ids.
            Assert.NotEqual(generator.GetUniqueId("SALT"), generator.GetUniqueId("OTHER"));
        }

        [Fact]
        public void A_made_up_unlock_code_is_refused()
        {
            var provider = new DesktopRegistrationProvider("IMD0", string.Empty);

            Assert.False(provider.IsUnlockCodeValid(provider.GetRegistrationNumber(), "0000-0000-0000-0000"));
        }
    }
}
