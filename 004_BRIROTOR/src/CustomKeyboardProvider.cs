/*
 * Changes a Telerik grid's keyboard handling so that Tab and Return run no built-in commands. The
 * base class's commands are gathered for each key and emptied for those two keys, while every
 * other key keeps its default commands.
 */
using System.Collections.Generic;
using System.Linq;
using Telerik.Windows.Controls;
using System.Windows.Input;
using Telerik.Windows.Controls.GridView;
using System.Collections;

namespace BRIROTOR
{
    public class CustomKeyboardProvider : DefaultKeyboardCommandProvider
    {
        public CustomKeyboardProvider(GridViewDataControl grid)
            : base(grid)
        { }

        public override IEnumerable<ICommand> ProvideCommandsForKey(Key key)
        {
            IList<ICommand> commandsForKey = base.ProvideCommandsForKey(key).ToList();

            if (key == Key.Tab || key == Key.Return)
            {
                commandsForKey.Clear();
            }

            return commandsForKey;
        }
    }
}
