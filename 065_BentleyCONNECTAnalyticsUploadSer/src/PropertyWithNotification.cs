/*
 * Creates notifying property holders and plants them into a member named by a lambda such as () =>
 * MyProp. The lambda is taken apart into the member and the object that owns it. A compiled
 * assignment then stores a new PropertyWithNotification<T> in that member, and the holder raises
 * PropertyChanged with the owner as sender and the member's name as the property name.
 * ExposeBorrowed also links the new holder to an existing one so that changes are copied across.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq.Expressions;

namespace Bentley.CONNECT.Analytics.UploadServiceConfigCommon
{
    /// <summary>
    /// A boilerplate class for our setup wizard, which basically wraps a field and exposes a property
    /// with INotifyPropertyChanged semantics.  Also exposes helper methods to initialize itself on
    /// a property initializer lambda expression, or bind to an existing property.
    /// </summary>
    public class PropertyWithNotification
    {
        /// <summary>
        /// Accepts only a body of the form constant.Member, which is what () =&gt; MyProp or ()
        /// =&gt; this.MyProp produce inside an instance member. A captured local or a nested path
        /// such as () =&gt; a.b.MyProp throws ArgumentException. The owner is recovered by
        /// compiling and running the constant on its own.
        /// </summary>
        private static void CrackPropertyExpression<T>(Expression<Func<PropertyWithNotification<T>>> exp, out MemberExpression member, out Object sender)
        {
            if (exp == null) throw new ArgumentNullException("exp");
            member = exp.Body as MemberExpression;
            var senderGetter = member != null ? member.Expression as ConstantExpression : null;
            if (member == null || senderGetter == null)
            {
                throw new ArgumentException("Lambda must return a property member of an object.");
            }

            var senderGetterLambda = Expression.Lambda(senderGetter);
            var senderGetterDel = senderGetterLambda.Compile();
            sender = senderGetterDel.DynamicInvoke();
        }

        private static void AssignInstanceToProperty<T>(MemberExpression member, PropertyWithNotification<T> property)
        {
            var env = Expression.Constant(property);
            // Expression.Assign requires a writable field or property, so a getter-only member
            // fails here.
            var assign = Expression.Assign(member, env);
            var assignLambda = Expression.Lambda(assign);
            var assignDel = assignLambda.Compile();
            assignDel.DynamicInvoke();
        }

        /// <summary>
        /// Initialize a field
        /// </summary>
        public static void InitOn<T>(Expression<Func<PropertyWithNotification<T>>> exp, Action onPropertyChanged = null)
        {
            MemberExpression member;
            Object sender;
            CrackPropertyExpression(exp, out member, out sender);

            var instance = new PropertyWithNotification<T>(member.Member.Name, sender);
            AssignInstanceToProperty(member, instance);

            if (onPropertyChanged != null)
            {
                instance.PropertyChanged += (s, e) => onPropertyChanged();
            }
        }

        /// <summary>
        /// Bind an existing field to a new target
        /// </summary>
        public static void ExposeBorrowed<T>(Expression<Func<PropertyWithNotification<T>>> exp, PropertyWithNotification<T> borrowed)
        {
            MemberExpression member;
            Object sender;
            CrackPropertyExpression(exp, out member, out sender);

            var instance = new PropertyWithNotification<T>(member.Member.Name, sender);
            AssignInstanceToProperty(member, instance);

            // The new holder starts at default(T), and copying the value before the handler below
            // is attached keeps that copy from echoing back to borrowed.
            if (!Equals(borrowed.Value, instance.Value))
            {
                instance.Value = borrowed.Value;
            }

            // Only changes to the new holder flow to borrowed. Nothing here subscribes to
            // borrowed, so later changes made through it are not seen by the new holder.
            instance.PropertyChanged += (s, e) =>
            {
                if (!Equals(borrowed.Value, instance.Value))
                {
                    borrowed.Value = instance.Value;
                }
            };
        }
    }

    public class PropertyWithNotification<T> : PropertyWithNotification, INotifyPropertyChanged
    {
        private T m_field;
        private readonly String m_propertyName;
        private readonly Object m_sender;

        public PropertyWithNotification(String propertyName, Object sender)
        {
            m_propertyName = propertyName;
            m_sender = sender;
        }

        public T Value { 
            get
            {
                return m_field;
            }
            set
            {
                // Assigning an equal value, as judged by EqualityComparer<T>.Default, raises no
                // event.
                if (EqualityComparer<T>.Default.Equals(m_field, value)) return;
                m_field = value;
                OnPropertyChanged(m_propertyName);
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null) handler(m_sender, new PropertyChangedEventArgs(propertyName));
        }
    }
}
