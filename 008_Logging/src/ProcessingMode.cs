/*
 * Off is zero, so an unset value reads as Off, and the members run from 0 to 4.
 */
namespace Logging{public
enum ProcessingMode{
Off=0,
Auto=1,
Manual=2,
Forced=3,
Disabled=4,
}
}
