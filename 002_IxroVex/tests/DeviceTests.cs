using System;
using System.IO;
using IxroVex.Backlight;
using IxroVex.Peripherals;
using IxroVex.Power;
using IxroVex.Sound;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace IxroVex.Tests
{
    /// <summary>The library's device classes on the device stand-in, whose files are in the working folder.</summary>
    public class DeviceTests
    {
        private static Peripherals.Peripherals OnModel(string model)
        {
            File.WriteAllText("model.txt", model + "\n");
            new Peripherals.Peripherals().Dispose();   // forgets the model used before
            return new Peripherals.Peripherals();
        }

        [Fact]
        public void WirelessSlotSwitchesOffAndOnOnEveryModel()
        {
            foreach (string model in new[] { "Model 7525", "NetbookPro" })
            {
                using (OnModel(model))
                {
                    Assert.True(Peripherals.Peripherals.SetPowerState("PCMCIA Slot0", 0));
                    Assert.Equal(0, Peripherals.Peripherals.GetPowerState("PCMCIA Slot0"));
                    Peripherals.Peripherals.SetPowerState("PCMCIA Slot0", 1);
                    Assert.Equal(1, Peripherals.Peripherals.GetPowerState("PCMCIA Slot0"));
                }
            }
        }

        [Fact]
        public void NetbookProOnlyPeripheralsAreControlledThereAndRefusedElsewhere()
        {
            using (OnModel("NetbookPro"))
            {
                Assert.True(Peripherals.Peripherals.SetPowerState("USB", 0));
                Assert.Equal("0", File.ReadAllText("power.usb").Trim());
                Assert.Throws<ArgumentException>(() => Peripherals.Peripherals.GetPowerState("SD-MMC"));
            }
            using (OnModel("Model 8525"))
            {
                Assert.Throws<ArgumentException>(() => Peripherals.Peripherals.SetPowerState("USB", 1));
                Assert.Throws<ArgumentException>(() => Peripherals.Peripherals.GetPowerState("Modem"));
            }
        }

        [Fact]
        public void BatteryFiguresAreReadAndTheBackupStatusMapped()
        {
            File.WriteAllText("battery.txt", "percent=55\ncurrent=-210\nbackup=4\n");
            Assert.Equal(55, PowerManagement.MainBatteryPercent);
            Assert.Equal(-210, PowerManagement.MainBatteryCurrent);
            Assert.Equal(PowerManagement.BatteryStatusValues.BatteryCriticalLowState, PowerManagement.BackupBatteryStatus);
            File.WriteAllText("battery.txt", "percent=255\nbackup=128\n");
            Assert.Equal(0, PowerManagement.MainBatteryPercent);
            Assert.Equal(PowerManagement.BatteryStatusValues.BatteryNotPresentState, PowerManagement.BackupBatteryStatus);
        }

        [Fact]
        public void BacklightLevelSetIsReadBack()
        {
            BacklightControl.DisplayBacklightIntensity = 63;
            Assert.Equal(63, BacklightControl.DisplayBacklightIntensity);
            BacklightControl.DisplayBacklightIntensity = 9;
            Assert.Equal(9, BacklightControl.DisplayBacklightIntensity);
        }

        [Fact]
        public void ToneIsPlayedForItsDuration()
        {
            File.Delete("device.log");
            Beeper.PlayTone(250, 500, 100);
            Sound.Sound.PlayWaveSystem("Critical Stop");
            string log = File.ReadAllText("device.log");
            Assert.Contains("PlaySound tone 500 ms", log);
            Assert.Contains("PlaySound system Critical Stop", log);
        }
    }
}
