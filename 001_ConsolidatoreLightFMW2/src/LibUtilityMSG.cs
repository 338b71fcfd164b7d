// LibUtilityMSG: only `using` lines name it; no type of it is used.
namespace LibUtilityMSG { }
