/*
 * Two kinds, document or environment; the default value zero names neither.
 */
using System;
using System.Runtime;

namespace ProjectWise.Environment
{
	public enum Type
	{
		Document = 1,
		Environment = 2
	}
}
