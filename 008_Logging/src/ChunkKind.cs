namespace Logging
{
  /// <summary>
  /// Sizes are listed out of numeric order, and since none is zero, the default matches no member.
  /// </summary>
  public enum ChunkKind : int
  {
    Chunk54 = 54,
    Chunk16384 = 16384,
    Chunk96 = 96,
    Chunk200 = 200,
    Chunk300 = 300,
  }
}
