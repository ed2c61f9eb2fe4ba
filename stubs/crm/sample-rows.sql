-- Stand-in CRM rows for a run: customers whose host is the platform stand-in on 127.0.0.1, and
-- the listed newest version of the program. Load after 003_QuanoVo/sql/sugarcrm.sql; set
-- @update_url first to the file the version row offers. Safe to run again.
USE `sugarcrm`;

REPLACE INTO `accounts` (`id`, `name`) VALUES
  ('a0000000-0000-4000-8000-000000000001', 'Northwind Clinic'),
  ('a0000000-0000-4000-8000-000000000002', 'Contoso Printing');

REPLACE INTO `contacts` (`id`, `first_name`) VALUES
  ('c0000000-0000-4000-8000-000000000001', 'Nina'),
  ('c0000000-0000-4000-8000-000000000002', 'Carl');

REPLACE INTO `contacts_cstm` (`id_c`, `internet_ip_address_c`, `windows_logon_name_c`, `windows_logon_password_c`) VALUES
  ('c0000000-0000-4000-8000-000000000001', '127.0.0.1', 'root', 'StandIn#1'),
  ('c0000000-0000-4000-8000-000000000002', '127.0.0.1', 'root', 'StandIn#1');

REPLACE INTO `accounts_contacts` (`id`, `contact_id`, `account_id`) VALUES
  ('ac000000-0000-4000-8000-000000000001', 'c0000000-0000-4000-8000-000000000001', 'a0000000-0000-4000-8000-000000000001'),
  ('ac000000-0000-4000-8000-000000000002', 'c0000000-0000-4000-8000-000000000002', 'a0000000-0000-4000-8000-000000000002');

REPLACE INTO `gr_addon_versions` (`id`, `name`, `major`, `minor`, `build`, `revision`, `file_to_download`) VALUES
  ('v0000000-0000-4000-8000-000000000001', 'QuanoVo', 1, 0, 0, 0, @update_url);
