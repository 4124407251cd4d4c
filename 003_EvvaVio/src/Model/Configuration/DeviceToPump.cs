/*
 * Pairs one PumpId with one DeviceId, linking a device to a pump.
 */
namespace EvvaVio.Model.Configuration
{
    public class DeviceToPump
    {
        public long PumpId { get; set; }

        public string DeviceId { get; set; }
    }
}
