/*
 * Combines search conditions so that an entry matches when any one of them does.
 */
using System;
using System.Collections;
using Quatezo;

namespace Quatezo.IO

{
	public class OrSearchCondition : SearchCondition
	{
		private readonly SearchCondition[] _conditions;

		public OrSearchCondition(params object[] conditions) : base(SearchConditionFileTypes.Any)
		{
			_conditions = ExtractConditions(conditions);
			// Fewer than two extracted conditions throw ArgumentOutOfRangeException, reporting the
			// count found.
			if(_conditions.Length < 2)
				throw new ArgumentOutOfRangeException("conditions", _conditions.Length, "An OrSearchCondition requires at least two conditions.");
		}

		public override bool Matches(IFileInfo file)
		{
			if(file == null)
				throw new ArgumentNullException("file");

			// Everything except an explicit No from MatchesOneCondition counts as a match.
			return !(MatchesOneCondition(file, _conditions, FileTypes) == SearchConditionResult.No);
		}

		public IEnumerable Conditions { get { return _conditions; } }

		/// <summary>
		/// Reading gives the union of the inner conditions' file types; setting writes the same
		/// value to each inner condition.
		/// </summary>
		public override SearchConditionFileTypes FileTypes
		{
			get
			{
				SearchConditionFileTypes ret = SearchConditionFileTypes.None;
				foreach(SearchCondition condition in _conditions)
					ret |= condition.FileTypes;
				return ret;
			}
			set
			{
				foreach(SearchCondition condition in _conditions)
					condition.FileTypes = value;
			}
		}
	}
}
