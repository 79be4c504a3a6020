/*
 * Default is zero, so an unset value reads as Default.
 */
namespace Logging{public
enum OutputKind{
Default=0,
Pdf=1,
Image=2,
}
}
