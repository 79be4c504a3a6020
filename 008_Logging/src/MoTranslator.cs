/*
 * Loads a binary MO translation catalog into a dictionary keyed by (text, context) and answers
 * lookups from it. LoadMoFile empties the dictionary first, so Translate returns its input
 * unchanged until a load has filled it, and a load that throws partway can leave the dictionary
 * partly filled. The header's magic value sets the byte order. ReadStringAt then follows each
 * table entry, a length and an offset, to its string, and reverses both numbers when the file's
 * byte order differs from the machine's.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

namespace Logging {
	public class MoTranslator {
		private Dictionary<Tuple<string, string>, string> translations = new Dictionary<Tuple<string, string>, string>();

		private struct MoHeader {
			public uint Magic;
			public uint Revision;
			public uint StringCount;
			public uint OriginalTableOffset;
			public uint TranslationTableOffset;
			public uint HashTableSize;
			public uint HashTableOffset;
		}

		[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Auto)]
		private struct MoReaderState {
			public FileStream Stream;
			public bool IsBigEndian;
		}

		/// <summary>
		/// Reads a 32-bit length and a 32-bit offset at the given position and then reads that many
		/// bytes at the offset. It fails on a seek or read error, on a zero length, or on an empty
		/// result.
		/// </summary>
		private static bool ReadStringAt(long offset, out string value, ref MoReaderState state) {
			value = "";
			uint length = 0;
			uint stringOffset = 0;
			if (StreamExtensions.TrySeek(state.Stream, offset) && StreamExtensions.TryReadUInt32(state.Stream, ref length) && StreamExtensions.TryReadUInt32(state.Stream, ref stringOffset) && length > 0) {
				if (state.IsBigEndian) {
					length = NumericHelpers.ReverseBytes32(length);
					stringOffset = NumericHelpers.ReverseBytes32(stringOffset);
				}

				if (StreamExtensions.TrySeek(state.Stream, stringOffset)) {
					value = StreamExtensions.ReadString(state.Stream, (int)length);
					return !StringExtensions.IsNullOrEmpty(value);
				}
			}

			return false;
		}

		public bool LoadMoFile(string path) {
			MoReaderState state;
			state.Stream = null;
			state.IsBigEndian = false;

			try {
				this.translations.Clear();
				MoHeader header;
				if (!FileHelpers.FileExists(path)) {
					string stem = PathHelper.GetFileStem(path);
					// A missing file whose stem is exactly two characters falls back to the first
					// file returned for stem_*.mo in the same folder, so de.mo could resolve to
					// de_AT.mo.
					if (stem.Length == 2) {
						string[] candidates = DirectoryHelper.GetFiles(PathHelper.GetParentDirectory(path), stem + "_*.mo");
						if (!CollectionExtensions.IsNullOrEmpty<string>(candidates)) {
							path = candidates[0];
						} else {
							return false;
						}
					} else {
						return false;
					}
				}

				state.Stream = File.Open(path, FileMode.Open, FileAccess.Read);
				header = StreamExtensions.ReadStruct<MoHeader>(state.Stream);

				// Only one magic value or its byte-reversed form is accepted. IsBigEndian is set
				// when the match disagrees with the machine's byte order and means that every
				// later field must be reversed. Magic itself is compared raw.
				if (header.Magic != 2500072158u && header.Magic != 3725722773u) {
					return false;
				} else {
					state.IsBigEndian = !(BitConverter.IsLittleEndian == (header.Magic == 2500072158u));
					if (state.IsBigEndian) {
						header.StringCount = NumericHelpers.ReverseBytes32(header.StringCount);
						header.OriginalTableOffset = NumericHelpers.ReverseBytes32(header.OriginalTableOffset);
						header.TranslationTableOffset = NumericHelpers.ReverseBytes32(header.TranslationTableOffset);
						header.HashTableSize = NumericHelpers.ReverseBytes32(header.HashTableSize);
						header.HashTableOffset = NumericHelpers.ReverseBytes32(header.HashTableOffset);
					}

					// Entry i of each table sits at the table offset plus i × 8, so with the
					// originals table at 28, entry 3 is at 52.
					for (var index = 0; index < header.StringCount; index++) {
						long originalEntry = header.OriginalTableOffset + index * 4 * 2;
						long translationEntry = header.TranslationTableOffset + index * 4 * 2;
						string original;
						string translation;

						if (ReadStringAt(originalEntry, out original, ref state) && ReadStringAt(translationEntry, out translation, ref state)) {
							var context = "";
							// An original written as context, char 4, text becomes the key (text,
							// context). Without a separator the context stays empty, and a later
							// duplicate key overwrites an earlier one.
							var parts = original.Split((char)4).ToList();
							if (parts.Count > 1) {
								context = parts[0];
								original = parts[1];
							}
							this.translations[new Tuple<string, string>(original, context)] = translation;
						}
					}

					return true;
				}
			} catch {} finally {
				state.Stream?.Close();
			}

			return false;
		}

		public string Translate(string text, string context) {
			// Context must match exactly, empty for entries without one, and an unmatched pair
			// returns the input text.
			string translation;
			return this.translations.TryGetValue(new Tuple<string, string>(text, context), out translation) ? translation : text;
		}
	}
}
