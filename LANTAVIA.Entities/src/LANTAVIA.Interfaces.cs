// LANTAVIA.Interfaces is a VB library that references this one; cls_PurchaseRequest imports the
// namespace but uses none of its types, so declaring the namespace here lets that import resolve.
namespace LANTAVIA.Interfaces
{
}
