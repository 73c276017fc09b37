-- Persons (ids 20000-20999), registered as (structure.identity 5001, cluster.identity.person 5011, id)
-- with a name (field.identif.name 101) and an address XML (field.identif.address 5162).
-- 20001 has two dated Personal cards, an Emergency and a Reference contact; 20002 one card; 20003 no address.
INSERT INTO [Relation] VALUES (5001, 5011, 20001), (5001, 5011, 20002), (5001, 5011, 20003);
INSERT INTO [ShortText] VALUES (20001, 101, 'Anna Berg'), (20002, 101, 'Carl Diaz'), (20003, 101, 'Eva Fox');
INSERT INTO [Xml] VALUES (20001, 5162, '<AddressList><Person>
<Address type="Personal"><Cards>
<Card id="1" date="2023-01-15"><Street id="s1" Value="1 Old Road"/><City id="c1" Value="Leeds"/></Card>
<Card id="2" date="2024-06-01"><Street id="s2" Value="9 New Street"/><City id="c2" Value="York"/></Card>
</Cards></Address>
<Address type="Emergency"><Contacts><Contact id="e1" name="Bob Berg" title="Brother"><Cards>
<Card id="e1c" date="2024-02-01"><Phone id="p1" Value="0113 555 0101"/></Card>
</Cards></Contact></Contacts></Address>
<Address type="Reference"><Contacts><Contact id="r1"><Cards>
<Card id="r1c" date="2022-05-05"><Email id="m1" Value="ref@example.com"/></Card>
</Cards></Contact></Contacts></Address>
</Person></AddressList>'),
(20002, 5162, '<AddressList><Person><Address type="Personal"><Cards>
<Card id="1" date="2021-03-03"><Street id="s1" Value="4 Mill Lane"/></Card>
</Cards></Address></Person></AddressList>');
