/*
 * Shows a floating legend preview beside a combo box while its drop-down list is open. Opening the
 * list reloads the legend library when its fingerprint has changed, creates the preview panel on
 * the owning form and starts a 60 ms timer. Each tick asks the native list which item is under the
 * cursor and shows that item's preview once the cursor has rested on it long enough. Closing,
 * hiding or disabling the combo hides the panel, and disposing the combo disposes this controller,
 * which unhooks every handler and removes the panel.
 */
using System.Runtime.InteropServices;using RMFreeCore.Common;using RMFreeCore.IO.Xml;using RMFreeCore.Models;namespace RMFreeForms;
public sealed class LegendComboPreviewController:IDisposable{
 [DllImport("user32.dll")]static extern bool GetComboBoxInfo(IntPtr hwndCombo,ref COMBOBOXINFO info);[DllImport("user32.dll")]static extern bool GetCursorPos(out POINT point);[DllImport("user32.dll")]static extern bool ScreenToClient(IntPtr windowHandle,ref POINT point);[DllImport("user32.dll",CharSet=CharSet.Auto)]static extern IntPtr SendMessage(IntPtr windowHandle,int message,IntPtr wParam,IntPtr lParam);
 [StructLayout(LayoutKind.Sequential)] struct POINT{public int X; public int Y;}[StructLayout(LayoutKind.Sequential)] struct RECT{public int Left,Top,Right,Bottom;}[StructLayout(LayoutKind.Sequential)] struct COMBOBOXINFO{public int cbSize;public RECT rcItem,rcButton;public int stateButton;public IntPtr hwndCombo,hwndItem,hwndList;}
 /// <summary>
 /// A preview appears only after the same item stays under the cursor for 250 ms; LB_ITEMFROMPOINT
 /// is the list-box message that maps a client point to an item index.
 /// </summary>
 const int PreviewDelayMilliseconds=250;const int LB_ITEMFROMPOINT=0x01a9;
 /// <summary>
 /// _previews is keyed by trimmed legend name, ignoring case; _hoveredIndex is -1 while no item is
 /// being timed; _numeric, when set, keeps only legends whose IsNumeric matches it.
 /// </summary>
 readonly ComboBox _comboBox;readonly Dictionary<string,LegendPreviewData> _previews;readonly System.Windows.Forms.Timer _hoverTimer;LegendPreviewPanel? _previewPanel;Form? _parentForm;long _hoverStartedAt;int _hoveredIndex=-1;bool _disposed;readonly bool? _numeric;readonly string[] _fixedOptions;
 string _fingerprint;
 public LegendComboPreviewController(ComboBox comboBox,IEnumerable<LegendPreviewData> previews,bool? numeric=null,IEnumerable<string>? fixedOptions=null){_comboBox=comboBox??throw new ArgumentNullException(nameof(comboBox));_previews=new(StringComparer.OrdinalIgnoreCase);SetPreviews(previews);_numeric=numeric;_fixedOptions=fixedOptions?.ToArray()??Array.Empty<string>();_fingerprint=LegendLibrary.Fingerprint(RecMinPaths.AppDrawPath);_hoverTimer=new System.Windows.Forms.Timer{Interval=60};_hoverTimer.Tick+=HoverTimer_Tick;_comboBox.DropDown+=ComboBox_DropDown;_comboBox.DropDownClosed+=ComboBox_DropDownClosed;_comboBox.VisibleChanged+=ComboBox_VisibleChanged;_comboBox.EnabledChanged+=ComboBox_EnabledChanged;_comboBox.Disposed+=ComboBox_Disposed;}
 public void SetPreviews(IEnumerable<LegendPreviewData>? previews){_previews.Clear();if(previews!=null)foreach(var preview in previews){if(preview!=null&&!string.IsNullOrWhiteSpace(preview.Name))_previews[preview.Name.Trim()]=preview;}HidePreview();}
 void ComboBox_DropDown(object? sender,EventArgs e){RefreshLibrary();EnsurePreviewPanel();ResetHover();_hoverTimer.Start();}
 /// <summary>
 /// Items become the fixed options followed by the sorted legend names, with case-insensitive
 /// duplicates after the first dropped. The previous selection is matched again ignoring case; if
 /// it is gone, FindIndex yields -1 and nothing is selected.
 /// </summary>
 void RefreshLibrary(){string current=LegendLibrary.Fingerprint(RecMinPaths.AppDrawPath);if(current==_fingerprint)return;var previews=LegendsXmlReader.LoadLegendPreviews(RecMinPaths.AppDrawPath).Where(p=>_numeric==null||p.IsNumeric==_numeric.Value).OrderBy(p=>p.Name).ToArray();string? selected=_comboBox.SelectedItem as string;var values=_fixedOptions.Concat(previews.Select(p=>p.Name)).Distinct(StringComparer.OrdinalIgnoreCase).ToList();SetPreviews(previews);_comboBox.DataSource=values;_comboBox.SelectedIndex=values.FindIndex(n=>string.Equals(n,selected,StringComparison.OrdinalIgnoreCase));_fingerprint=current;HidePreview();}
 void ComboBox_DropDownClosed(object? sender,EventArgs e){_hoverTimer.Stop();ResetHover();HidePreview();}
 void ComboBox_VisibleChanged(object? sender,EventArgs e){if(!_comboBox.Visible)HidePreview();}
 void ComboBox_EnabledChanged(object? sender,EventArgs e){if(!_comboBox.Enabled)HidePreview();}
 void ComboBox_Disposed(object? sender,EventArgs e)=>Dispose();
 /// <summary>
 /// Hover is timed per index: a new index restarts the clock and hides the panel, and only a tick
 /// at least 250 ms later shows it. Example: the cursor reaches item 3 at 1000 ms; ticks before
 /// 1250 wait, and the first tick at or after 1250 looks up the item's trimmed text and shows its
 /// preview, or hides the panel if no legend has that name.
 /// </summary>
 void HoverTimer_Tick(object? sender,EventArgs e){if(_disposed||!_comboBox.Visible||!_comboBox.Enabled||!_comboBox.DroppedDown){HidePreview();return;}int hoveredIndex=GetHoveredItemIndex();if(hoveredIndex<0||hoveredIndex>=_comboBox.Items.Count){ResetHover();HidePreview();return;}if(hoveredIndex!=_hoveredIndex){_hoveredIndex=hoveredIndex;_hoverStartedAt=Environment.TickCount64;HidePreview();return;}if(Environment.TickCount64-_hoverStartedAt<PreviewDelayMilliseconds)return;object item=_comboBox.Items[hoveredIndex];string? text=_comboBox.GetItemText(item)?.Trim();if(string.IsNullOrWhiteSpace(text)||!_previews.TryGetValue(text,out var preview)){HidePreview();return;}ShowPreview(preview);}            
 /// <summary>
 /// The panel is a child of the form, not the combo, so it can sit outside the combo's bounds; it
 /// is recreated if disposed.
 /// </summary>
 void EnsurePreviewPanel(){if(_previewPanel!=null&&!_previewPanel.IsDisposed)return;_parentForm=_comboBox.FindForm();if(_parentForm==null||_parentForm.IsDisposed)return;_previewPanel=new LegendPreviewPanel{Visible=false,TabStop=false};_parentForm.Controls.Add(_previewPanel);_previewPanel.BringToFront();}
 void ShowPreview(LegendPreviewData preview){if(preview==null||preview.Rows==null||preview.Rows.Count==0){HidePreview();return;}EnsurePreviewPanel();if(_previewPanel==null||_previewPanel.IsDisposed||_parentForm==null||_parentForm.IsDisposed)return;bool darkMode=IsDarkColor(_comboBox.BackColor);_previewPanel.SetPreview(preview,darkMode);PositionPreviewPanel();_previewPanel.Visible=true;_previewPanel.BringToFront();}
 /// <summary>
 /// Places the panel 8 px right of the combo's top edge, flips it to 8 px left of the combo if it
 /// would come within 4 px of the form's right edge, then clamps it 4 px inside every edge.
 /// Example: form 800 wide, combo right at 700, panel 230 wide gives x 708; 938 exceeds 796, so the
 /// left side is used.
 /// </summary>
 void PositionPreviewPanel(){if(_previewPanel==null||_parentForm==null)return;Rectangle comboRectangle=_comboBox.RectangleToScreen(_comboBox.ClientRectangle);Rectangle formRectangle=_parentForm.ClientRectangle;Point right=_parentForm.PointToClient(new Point(comboRectangle.Right,comboRectangle.Top));Point left=_parentForm.PointToClient(new Point(comboRectangle.Left,comboRectangle.Top));int x=right.X+8;int y=right.Y;if(x+_previewPanel.Width>formRectangle.Right-4)x=left.X-_previewPanel.Width-8;if(x<formRectangle.Left+4)x=formRectangle.Left+4;if(y+_previewPanel.Height>formRectangle.Bottom-4)y=formRectangle.Bottom-_previewPanel.Height-4;if(y<formRectangle.Top+4)y=formRectangle.Top+4;_previewPanel.Location=new Point(x,y);}
 /// <summary>
 /// cbSize must be set before GetComboBoxInfo fills the structure. LB_ITEMFROMPOINT returns the
 /// nearest item in the low word and a nonzero high word when the point is outside the list's
 /// client area, which is reported as -1.
 /// </summary>
 int GetHoveredItemIndex(){if(!_comboBox.IsHandleCreated)return-1;COMBOBOXINFO info=new(){cbSize=Marshal.SizeOf<COMBOBOXINFO>()};if(!GetComboBoxInfo(_comboBox.Handle,ref info)||info.hwndList==IntPtr.Zero)return-1;if(!GetCursorPos(out POINT point))return-1;if(!ScreenToClient(info.hwndList,ref point))return-1;IntPtr result=SendMessage(info.hwndList,LB_ITEMFROMPOINT,IntPtr.Zero,MakeLParam(point.X,point.Y));int packed=(int)result.ToInt64();int index=packed&0xffff;int flag=(packed>>16)&0xffff;return flag==0?index:-1;}
 /// <summary>
 /// MakeLParam packs x into the low 16 bits and y into the high 16 bits. IsDarkColor uses Rec. 709
 /// luma weights: white gives 255 and is light, while (38, 38, 42) gives about 38 and is dark.
 /// </summary>
 static IntPtr MakeLParam(int low,int high)=>new(((high&0xffff)<<16)|(low&0xffff));static bool IsDarkColor(Color color)=>((color.R*0.2126+color.G*0.7152+color.B*0.0722)<128);
 void ResetHover(){_hoveredIndex=-1;_hoverStartedAt=0;}
 void HidePreview(){if(_previewPanel!=null&&!_previewPanel.IsDisposed)_previewPanel.Visible=false;}
 public void Dispose(){if(_disposed)return;_disposed=true;_hoverTimer.Stop();_hoverTimer.Tick-=HoverTimer_Tick;_hoverTimer.Dispose();_comboBox.DropDown-=ComboBox_DropDown;_comboBox.DropDownClosed-=ComboBox_DropDownClosed;_comboBox.VisibleChanged-=ComboBox_VisibleChanged;_comboBox.EnabledChanged-=ComboBox_EnabledChanged;_comboBox.Disposed-=ComboBox_Disposed;if(_previewPanel!=null){if(_previewPanel.Parent!=null)_previewPanel.Parent.Controls.Remove(_previewPanel);_previewPanel.Dispose();_previewPanel=null;}_parentForm=null;}
}
