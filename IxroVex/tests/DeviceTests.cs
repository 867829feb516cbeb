/*
 * Checks that the battery properties return the figures written to battery.txt in the working
 * folder, and that backup flags map to their enum names.
 */
using System.IO;
using IxroVex.Power;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace IxroVex.Tests
{
    /// <summary>The library's device classes on the device stand-in, whose files are in the working folder.</summary>
    public class DeviceTests
    {
        [Fact]
        public void BatteryFiguresAreReadAndTheBackupStatusMapped()
        {
            File.WriteAllText("battery.txt", "percent=55\ncurrent=-210\nbackup=4\n");
            Assert.Equal(55, PowerManagement.MainBatteryPercent);
            Assert.Equal(-210, PowerManagement.MainBatteryCurrent);
            Assert.Equal(PowerManagement.BatteryStatusValues.BatteryCriticalLowState, PowerManagement.BackupBatteryStatus);
            // A percent of 255 exercises the over-100 rule, and a backup value of 128 is the
            // not-present flag.
            File.WriteAllText("battery.txt", "percent=255\nbackup=128\n");
            Assert.Equal(0, PowerManagement.MainBatteryPercent);
            Assert.Equal(PowerManagement.BatteryStatusValues.BatteryNotPresentState, PowerManagement.BackupBatteryStatus);
        }
    }
}
