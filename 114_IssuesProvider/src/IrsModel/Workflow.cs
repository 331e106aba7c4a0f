/*
 * Reads workflow definitions out of a server Instance's loose property dictionary and turns them
 * into typed views. Workflow's getters look up their key on every access and rebuild their lists
 * each time. They fall back to empty or null values when a key is absent or its value has the
 * wrong top-level type. Nested dictionaries become State and Transition objects, which copy their
 * values once in their constructors.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace IssuesProvider.IrsModel
{
	public class Workflow : BaseInstanceAdapter
	{
		public Workflow(Instance instance) { _instance = instance; }

		/// <summary>
		/// A missing key and a non-string value both give an empty string, so callers never get
		/// null here.
		/// </summary>
		public string Classification
		{
			get
			{
				object value;
				_instance.properties.TryGetValue("Classification", out value);
				var returnVal = value as string;
				return null == returnVal ? string.Empty : returnVal;
			}
		}

		public string Discipline
		{
			get
			{
				object value;
				_instance.properties.TryGetValue("Discipline", out value);
				var returnVal = value as string;
				return null == returnVal ? string.Empty : returnVal;
			}
		}

		/// <summary>
		/// Each element is cast to string, so a non-string entry throws InvalidCastException when
		/// the list is built; a missing or non-enumerable value gives an empty list.
		/// </summary>
		public List<string> StartStates
		{
			get
			{
				object value;
				if (_instance.properties.TryGetValue("StartStates", out value))
				{
					var returnVal = value as IEnumerable;
					if (null != returnVal) return returnVal.Cast<string>().ToList();
				}
				return new List<string>();
			}
		}

		/// <summary>
		/// Every element must be a Dictionary&lt;string, object&gt; and is wrapped as a State; a
		/// fresh list is built on each access, so keep the result when looping.
		/// </summary>
		public List<State> States
		{
			get
			{
				object value;
				if (_instance.properties.TryGetValue("States", out value))
				{
					var returnVal = value as IEnumerable;
					if (null == returnVal) return new List<State>();
					return returnVal.Cast<Dictionary<string, object>>().Select(v => new State(v)).ToList();
				}
				return new List<State>();
			}
		}

		/// <summary>
		/// Returns null rather than an empty State when the key is missing or its value isn't a
		/// dictionary.
		/// </summary>
		public State UninitializedState
		{
			get
			{
				object value;
				if (_instance.properties.TryGetValue("UninitializedState", out value) && value is Dictionary<string, object>)
					return new State(value as Dictionary<string, object>);
				return null;
			}
		}

		public List<Transition> Transitions
		{
			get
			{
				object value;
				if (_instance.properties.TryGetValue("Transitions", out value))
				{
					var returnVal = value as IEnumerable;
					if (null == returnVal) return new List<Transition>();
					return returnVal.Cast<Dictionary<string, object>>().Select(v => new Transition(v)).ToList();
				}
				return new List<Transition>();
			}
		}

		/// <summary>
		/// Falls back to PredefinedStartTransitions when there is no StartingTransitions key, its
		/// value isn't enumerable, or the collection is empty. Example: StartStates
		/// ["Open","Draft"] with no StartingTransitions yields one transition whose End is
		/// ["Open"].
		/// </summary>
		public List<Transition> StartTransitions
		{
			get
			{
				object value;
				if (_instance.properties.TryGetValue("StartingTransitions", out value))
				{
					var returnVal = value as IEnumerable;
					if (returnVal == null || !returnVal.Cast<Dictionary<string, object>>().Any()) return PredefinedStartTransitions;
					return returnVal.Cast<Dictionary<string, object>>().Select(v => new Transition(v)).ToList();
				}
				return PredefinedStartTransitions;
			}
		}

		/// <summary>
		/// Builds a single transition into the first start state, so a create action still exists
		/// when the workflow lists no starting transitions. Only SubmitDisplay and End are
		/// supplied, and with no start states the list is empty.
		/// </summary>
		List<Transition> PredefinedStartTransitions
		{
			get
			{
				if (!StartStates.Any()) return new List<Transition>();
				var startState = StartStates[0];
				var newProps = new Dictionary<string, object>();
				newProps["SubmitDisplay"] = string.Format(LocalizedStrings.Workflow_CreateAs_0, startState);
				newProps["End"] = new List<string> {startState};
				return new List<Transition>{new Transition(newProps)};
			}
		}
	}

	/// <summary>
	/// Copies Id, Name, Color, Closed and EditableProperties from one state dictionary at
	/// construction; Closed is kept as the string read from the dictionary.
	/// </summary>
	public class State : BasicPropsWrapper
	{
		public string Id { get; private set; }
		public string Name { get; private set; }
		public string Color { get; private set; }
		public string Closed { get; private set; }
		public List<string> EditableProperties { get; private set; }

		public State(Dictionary<string, object> props)
		{
			Id = GetValue(props, "Id");
			Name = GetValue(props, "Name");
			Color = GetValue(props, "Color");
			Closed= GetValue(props, "Closed");
			EditableProperties = GetStringCollection(props, "EditableProperties");
		}

		/// <summary>
		/// A State shows its Name wherever it is turned into text.
		/// </summary>
		public override string ToString() { return Name; }
	}


	public class Transition : BasicPropsWrapper
	{
		public string Start { get; private set; }
		public List<string> End { get; private set; }
		public List<KeyValuePair<string, string>> PropAssigns { get; private set; }
		public string SubmitDisplay { get; private set; }
		public string ButtonColor { get; private set; }
		public TransitionNotesEnum Note { get; private set; }

		public Transition(Dictionary<string, object> props)
		{
			Start = GetValue(props, "Start");
			SubmitDisplay  = GetValue(props, "SubmitDisplay");
			ButtonColor = GetValue(props, "ButtonColor");
			End = GetStringCollection(props, "End");
			// A negative Notes value is replaced by 1 before the enum cast; any other value is
			// cast as it is.
			var intVal = GetInt(props, "Notes");
			Note = (TransitionNotesEnum)(intVal >= 0 ? intVal : 1);
			PropAssigns = new List<KeyValuePair<string, string>>();
			// Only entries that are dictionaries with string Property and Value entries become
			// assignments; anything else is skipped without error, and a missing list leaves
			// PropAssigns empty.
			var list = GetCollection(props, "PropertyAssignments");
			if (null == list) return;
			foreach (var prop in list)
			{
				if (prop is Dictionary<string, object>)
				{
					var dict = prop as Dictionary<string, object>;
					if (dict.ContainsKey("Property") && dict.ContainsKey("Value") &&
						dict["Property"] is string && dict["Value"] is string)
					{
						var pa = new KeyValuePair<string, string>((string) dict["Property"], (string) dict["Value"]);
						PropAssigns.Add(pa);
					}
				}
			}
		}

		public override string ToString() { return SubmitDisplay; }
	}
}
