using System;

namespace Zenlavan.Xiph
{
	/// <summary>
	/// An <see cref="Enum"/> of the codecs available within Ogg containers 
	/// by Xiph
	/// </summary>
	public enum OggCodec
	{
		Vorbis,
		FLAC,
		Speex,
	}
}
