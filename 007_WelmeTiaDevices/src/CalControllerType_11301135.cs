/*
 * Two controller types with fixed values 0 and 1, so their numbers do not shift if the members are
 * reordered.
 */
namespace WelmeTia.Devices;

public enum CalControllerType_11301135
{
    CAL3300 = 0,
    N1020 = 1,
}
