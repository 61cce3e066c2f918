/*
 * Checks the data-bound values in a WPF element tree. Validate clears earlier results and calls
 * IsValidCall, which walks the logical tree, pushes each bound property to its source so binding
 * validation runs, and collects every reported message in Errors. The private helpers form a
 * second path that runs a binding's ValidationRules directly on reflected dependency properties
 * and ANDs the outcome into IsValid.
 */
using System;
using System.Reflection;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Collections;

namespace BRIROTOR
{
    public class Validator
    {
        private readonly List<string> _errors = new List<string>();

        public List<string> Errors
        {
            get
            {
                return this._errors;
            }
        }
        public static List<string> Errors2;

        private bool _isValid;
        public bool IsValid
        {
            get { return this._isValid; }
        }

        /// <summary>
        /// Clears earlier state so that Errors and IsValid describe only this run; the result of
        /// IsValidCall then replaces IsValid.
        /// </summary>
        public void Validate(DependencyObject content)
        {
            _isValid = true;
            _errors.Clear();
            _isValid = IsValidCall(content);
        }

        public bool IsValidCall(DependencyObject parent)
        {
            bool isValid = true;
            string errorContent = "";
            // Only properties with a local value on this object are enumerated. Bound ones are
            // updated so their validation runs, and each failing binding adds its message.
            LocalValueEnumerator lve = parent.GetLocalValueEnumerator();
            LocalValueEntry entry;
            BindingExpression bExpression;

            while (lve.MoveNext())
            {
                entry = lve.Current;
                if (BindingOperations.IsDataBound(parent, entry.Property))
                {
                    bExpression = BindingOperations.GetBindingExpression(parent, entry.Property);
                    if (bExpression == null) continue;
                    bExpression.UpdateSource();
                    if (bExpression.HasError)
                    {
                        isValid = false;
                        errorContent = bExpression.ValidationError.ErrorContent.ToString();
                        _errors.Add(errorContent);
                    }
                }

            }
            // Children are checked without stopping at the first failure, so Errors collects
            // messages from the whole subtree.
            IEnumerable children = LogicalTreeHelper.GetChildren(parent);
            foreach (object obj in children)
            {
                if (obj is DependencyObject)
                {
                    DependencyObject d = (DependencyObject)obj;
                    if (!IsValidCall(d)) {
                        isValid = false;
                    }
                }
            }
            return isValid;
        }

        /// <summary>
        /// Post-order walk: an element's children are validated before the element's own bindings.
        /// </summary>
        private void ValidateDependencyObject(DependencyObject element)
        {
            foreach (object obj in LogicalTreeHelper.GetChildren(element))
            {
                if (obj is DependencyObject)
                {
                    this.ValidateDependencyObject((DependencyObject)obj);
                }
            }
            this.ValidateBindings(element);
        }

        private void ValidateBindings(DependencyObject element)
        {
            Type elementType = element.GetType();
            // DeclaredOnly limits this to static fields on the element's exact runtime type, so
            // dependency properties inherited from base classes are not checked.
            FieldInfo[] fields = elementType.GetFields(BindingFlags.Public | BindingFlags.Static | BindingFlags.DeclaredOnly);

            foreach (FieldInfo field in fields)
            {
                this.ValidatePropertyBinding(element, field);
            }
        }

        private void ValidatePropertyBinding(DependencyObject element, FieldInfo dependencyPropertyField)
        {
            DependencyProperty dependencyProperty = dependencyPropertyField.GetValue(element) as DependencyProperty;

            if (dependencyProperty == null)
            {
                return;
            }

            // GetBinding yields only a plain Binding, so properties bound with MultiBinding or
            // PriorityBinding stop here.
            Binding binding = BindingOperations.GetBinding(element, dependencyProperty);

            if (binding == null)
            {
                return;
            }

            foreach (ValidationRule rule in binding.ValidationRules)
            {
                ValidationResult result = rule.Validate(element.GetValue(dependencyProperty), CultureInfo.CurrentCulture);
                if (!result.IsValid)
                {
                    _errors.Add(result.ErrorContent.ToString());
                }

                // Results are combined with AND, so once IsValid is false, no later rule sets it
                // back.
                this._isValid &= result.IsValid;
            }

            // Afterwards, a Control's binding pushes its value to the source again; elements that
            // are not Controls are left unchanged.
            this.ResetValidationError(element, dependencyProperty);
        }

        private void ResetValidationError(DependencyObject element, DependencyProperty dependencyProperty)
        {
            Control control = element as Control;

            if (control == null)
            {
                return;
            }

            var bindingExpression = control.GetBindingExpression(dependencyProperty);

            if (bindingExpression != null)
            {
                bindingExpression.UpdateSource();
            }
        }
    }
}
