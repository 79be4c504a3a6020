/*
 * Three format codes, 1, 2 and 266; zero matches no member.
 */
namespace Logging
{
  public enum ImageFormat
  {
    Format266 = 266,
    Format1 = 1,
    Format2 = 2,
  }
}
