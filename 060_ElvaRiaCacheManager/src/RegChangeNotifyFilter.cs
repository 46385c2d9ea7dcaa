/*
 * Each member is a distinct power of two, so values combine with bitwise OR.
 */
using System;

namespace ElvaRia.Cache.Manager
{
	[Flags()]
	public enum RegChangeNotifyFilter
	{
		Key = 1,
		Attribute = 2,
		Value = 4,
		Security = 8
	}
}
