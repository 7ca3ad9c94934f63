using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace BeldeVel.Core.WinForms.UpDownItemManagement
{
    /// <summary>
    /// Keeps an ordered list of elements in a parent control, one below the other, and removes or
    /// moves an element when it asks to.
    /// </summary>
    public class UpDownRemovableParameterManager<T> where T : IUpDownRemovableParameter
    {
        private readonly Control myParentControl;
        private readonly Func<T> myCreateElement;
        private readonly UpDownRemovableParameterOptions myOptions;
        private readonly List<T> myElements = new List<T>();

        /// <summary>
        /// aCreateElement makes the element that AddElement() adds; it may be null when only
        /// AddElement(T) is used.
        /// </summary>
        public UpDownRemovableParameterManager(Control aParentControl, Func<T> aCreateElement, UpDownRemovableParameterOptions anOptions)
        {
            myParentControl = aParentControl;
            myCreateElement = aCreateElement;
            myOptions = anOptions ?? new UpDownRemovableParameterOptions();
        }

        public void AddElement()
        {
            AddElement(myCreateElement());
        }

        public void AddElement(T anElement)
        {
            myElements.Add(anElement);
            anElement.RemoveParameter += Element_RemoveParameter;
            anElement.MoveParameterUp += Element_MoveParameterUp;
            anElement.MoveParameterDown += Element_MoveParameterDown;
            myParentControl.Controls.Add(anElement.ParameterDisplayControl);
            LayoutElements();
        }

        /// <summary>
        /// The elements in their shown order, as a new list.
        /// </summary>
        public List<T> GetElements()
        {
            return new List<T>(myElements);
        }

        public void ClearElements()
        {
            foreach (T element in myElements.ToArray())
            {
                RemoveElement(element);
            }
            LayoutElements();
        }

        private void RemoveElement(T anElement)
        {
            anElement.RemoveParameter -= Element_RemoveParameter;
            anElement.MoveParameterUp -= Element_MoveParameterUp;
            anElement.MoveParameterDown -= Element_MoveParameterDown;
            myElements.Remove(anElement);
            myParentControl.Controls.Remove(anElement.ParameterDisplayControl);
        }

        private void Element_RemoveParameter(object sender, UpDownRemovableParameterChangeEventArgs e)
        {
            RemoveElement((T)e.Parameter);
            LayoutElements();
        }

        private void Element_MoveParameterUp(object sender, UpDownRemovableParameterChangeEventArgs e)
        {
            MoveElement((T)e.Parameter, -1);
        }

        private void Element_MoveParameterDown(object sender, UpDownRemovableParameterChangeEventArgs e)
        {
            MoveElement((T)e.Parameter, 1);
        }

        /// <summary>
        /// The first element does not move up and the last does not move down.
        /// </summary>
        private void MoveElement(T anElement, int aStep)
        {
            int index = myElements.IndexOf(anElement);
            int newIndex = index + aStep;
            if (index < 0 || newIndex < 0 || newIndex >= myElements.Count)
            {
                return;
            }
            myElements.RemoveAt(index);
            myElements.Insert(newIndex, anElement);
            LayoutElements();
        }

        private void LayoutElements()
        {
            int step = myOptions.HeightPerElement + myOptions.SpacingBetweenElements;
            int width = myOptions.UpDownRemovableParameterParentControlSizeOptions == eUpDownRemovableParameterParentControlSizeOptions.FixedHeight
                ? myParentControl.ClientSize.Width
                : myOptions.WidthPerElements;
            // AutoScroll shifts the origin, so the first element is placed at the scrolled top.
            int top = myParentControl is ScrollableControl scrollable ? scrollable.AutoScrollPosition.Y : 0;
            for (int i = 0; i < myElements.Count; i++)
            {
                Control c = myElements[i].ParameterDisplayControl;
                c.SetBounds(0, top + i * step, width, myOptions.HeightPerElement);
            }
            if (myOptions.UpDownRemovableParameterParentControlSizeOptions == eUpDownRemovableParameterParentControlSizeOptions.AdjustSizeDependingOnElements)
            {
                myParentControl.Height = myElements.Count * step;
            }
        }
    }
}
