using System;

namespace Zenlavan.Xiph
{
	/// <summary>
	/// An <see cref="Enum"/> of the three possible frequencies sampled at in a speex file.
	/// </summary>
	public enum SpeexBand
	{
		NarrowBand,
		WideBand,
		UltraWideband,
	}
}
